/*
 * Maps a Cross Industry Invoice XML tree onto nested classes whose element names and namespaces
 * are fixed by XmlSerializer attributes, and wraps a filled tree in an Invoice object. The Invoice
 * constructor takes a CrossIndustryInvoice tree that has already been built, together with a
 * content string. It walks the tree with null-conditional chains, passing four sub-nodes into the
 * Buyer, Seller, ReceiptTotal and AccountInfo constructors and storing six more references
 * directly. Those stored lists and objects are the same instances that live inside the tree, so a
 * change made through either path shows up in both. All the XML classes are nested inside Invoice,
 * so outside code names them as Invoice.CrossIndustryInvoice, Invoice.ExchangedDocument and so on.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace mimevel.einvoice.cii
{
    /// <summary>
    /// Holds shortcuts into one deserialized invoice plus the raw content string, and also acts as
    /// the enclosing scope for every XML mapping class below, which are nested types rather than
    /// separate top-level classes.
    /// </summary>
    public class Invoice
    {
        /// <summary>
        /// Built by passing the BuyerTradeParty node, or null when that node is missing, to the
        /// Buyer constructor; it stays null only when the constructor received a null invoice.
        /// </summary>
        public Buyer buyerDetails { get; set; }
        /// <summary>
        /// Built from the SellerTradeParty node in the same way as buyerDetails; if the agreement
        /// or party node is missing, Seller still gets constructed with a null argument.
        /// </summary>
        public Seller sellerDetails { get; set; }
        /// <summary>
        /// Receives the whole header settlement node, which also carries taxes, allowances, payment
        /// terms and the monetary summation, so ReceiptTotal can read any of them.
        /// </summary>
        public ReceiptTotal receiptDetails { get; set; }
        /// <summary>
        /// Built from the payment-means node nested four levels below the root; any missing level
        /// along the way hands null to AccountInfo.
        /// </summary>
        public AccountInfo accountInfo { get; set; }
        /// <summary>
        /// Shares the list instance held by SupplyChainTradeTransaction, so adding or removing line
        /// items here also changes
        /// invoice.SupplyChainTradeTransaction.IncludedSupplyChainTradeLineItem.
        /// </summary>
        public List<IncludedSupplyChainTradeLineItem> items { get; set; }
        /// <summary>
        /// Header-level tax breakdown only; the per-line taxes live inside each item's
        /// SpecifiedLineTradeSettlement and are not collected here.
        /// </summary>
        public List<ApplicableTradeTax> vats { get; set; }
        /// <summary>
        /// Same object as invoice.ExchangedDocument; it hangs directly off the root, so it can be
        /// set even when the trade transaction is missing.
        /// </summary>
        public ExchangedDocument exdoc { get; set; }
        /// <summary>
        /// Delivery party taken from the header delivery node; null when the delivery node or the
        /// party is absent.
        /// </summary>
        public ShipToTradeParty shipping { get; set; }
        /// <summary>
        /// Invoicee party taken from the header settlement, which is a separate node from the buyer
        /// in the trade agreement.
        /// </summary>
        public InvoiceeTradeParty inv { get; set; }
        /// <summary>
        /// The full root is kept so that parts not copied into shortcuts, such as
        /// ExchangedDocumentContext, stay reachable.
        /// </summary>
        public CrossIndustryInvoice invoice { get; set; }
        /// <summary>
        /// Stored exactly as passed; nothing here parses it or checks that it matches the invoice
        /// tree.
        /// </summary>
        public string content { get; set; }


        /// <summary>
        /// The two arguments are handled independently. With oInvoice null and strContent "abc",
        /// only content is set and the other ten properties stay null. With both given, every
        /// property is filled from the tree.
        /// </summary>
        public Invoice(CrossIndustryInvoice oInvoice, string strContent)
        {
            // A null root skips all ten assignments, so callers must expect every shortcut to be
            // null in that case. Inside the block the root itself is known to be non-null, and the
            // later ?. steps guard the levels below it.
            if (oInvoice != null)
            {
                // Whenever the root is non-null, the four wrapper properties always receive a new
                // object, even when their source node is null, because the constructor call is
                // made anyway. Whatever Seller does with a null argument decides the outcome.
                sellerDetails = new Seller(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeAgreement?.SellerTradeParty);
                buyerDetails = new Buyer(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeAgreement?.BuyerTradeParty);
                // If SupplyChainTradeTransaction is absent, this chain and every later chain
                // through it give null. That affects receiptDetails, accountInfo, items, vats,
                // shipping and inv, but not exdoc.
                receiptDetails = new ReceiptTotal(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement);
                // The chain runs root, then transaction, then settlement, then payment means; a
                // missing element at any of these levels gives null instead of throwing.
                accountInfo = new AccountInfo(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.SpecifiedTradeSettlementPaymentMeans);
                // Gives null when the transaction is missing; otherwise it is whatever list the
                // deserializer left on the transaction.
                items = oInvoice?.SupplyChainTradeTransaction?.IncludedSupplyChainTradeLineItem;
                vats = oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.ApplicableTradeTax;
                // Only depends on the root, so it survives a missing trade transaction.
                exdoc = oInvoice?.ExchangedDocument;
                shipping = oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeDelivery?.ShipToTradeParty;
                inv = oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.InvoiceeTradeParty;
                // Each assignment reads only from oInvoice and none reads another property, so
                // their order can change without changing any result.
                invoice = oInvoice;
            }

            // When strContent is null, content keeps its default of null, so the outcome matches
            // what the assignment itself would give.
            if (strContent != null)
            {
                content = strContent;
            }
        }
        /// <summary>
        /// Read with xs:boolean rules, where "true" and "1" give true and "false" and "0" give
        /// false. When the Indicator element is absent the property stays false, so absence and an
        /// explicit false look the same.
        /// </summary>
        [Serializable]
        [XmlRoot(ElementName = "TestIndicator", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class TestIndicator
        {
            /// <summary>
            /// The child lives in the UnqualifiedDataType namespace, not in its parent's. An
            /// Indicator element in any other namespace is treated as unknown and skipped, which
            /// leaves the value false.
            /// </summary>
            [XmlElement(ElementName = "Indicator", Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
            public bool Indicator { get; set; }
        }

        [XmlRoot(ElementName = "BusinessProcessSpecifiedDocumentContextParameter", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class BusinessProcessSpecifiedDocumentContextParameter
        {
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ID { get; set; }
        }

        /// <summary>
        /// The ID is kept as raw text; nothing checks it against a list of known guideline
        /// identifiers.
        /// </summary>
        [XmlRoot(ElementName = "GuidelineSpecifiedDocumentContextParameter", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class GuidelineSpecifiedDocumentContextParameter
        {
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ID { get; set; }
        }

        /// <summary>
        /// The element itself is in the CrossIndustryInvoice namespace while both children are in
        /// the ReusableAggregateBusinessInformationEntity namespace. Each namespace must match for
        /// its element to be read.
        /// </summary>
        [XmlRoot(ElementName = "ExchangedDocumentContext", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
        public class ExchangedDocumentContext
        {
            /// <summary>
            /// A missing TestIndicator element leaves this null rather than giving an object whose
            /// Indicator is false, so callers need a null check first.
            /// </summary>
            [XmlElement(ElementName = "TestIndicator", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public TestIndicator TestIndicator { get; set; }
            [XmlElement(ElementName = "GuidelineSpecifiedDocumentContextParameter", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GuidelineSpecifiedDocumentContextParameter GuidelineSpecifiedDocumentContextParameter { get; set; }
        }

        /// <summary>
        /// Both the format attribute and the text are kept as strings and nothing is parsed, so a
        /// malformed date passes through deserialization and must be checked by whoever interprets
        /// it.
        /// </summary>
        [XmlRoot(ElementName = "DateTimeString", Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
        public class DateTimeString
        {
            /// <summary>
            /// Unqualified attribute, so it matches a plain format="..." attribute with no prefix
            /// on the DateTimeString element.
            /// </summary>
            [XmlAttribute(AttributeName = "format")]
            public string Format { get; set; }
            [XmlText]
            public string Text { get; set; }
        }

        /// <summary>
        /// Wrapper whose only job is to hold the DateTimeString child in the UnqualifiedDataType
        /// namespace; reading the date takes IssueDateTime.DateTimeString.Text.
        /// </summary>
        [XmlRoot(ElementName = "IssueDateTime", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class IssueDateTime
        {
            [XmlElement(ElementName = "DateTimeString", Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
            public DateTimeString DateTimeString { get; set; }
        }

        /// <summary>
        /// All three fields are plain strings, so codes are not checked against any list and a
        /// missing element leaves null.
        /// </summary>
        [XmlRoot(ElementName = "IncludedNote", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class IncludedNote
        {
            [XmlElement(ElementName = "ContentCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ContentCode { get; set; }
            [XmlElement(ElementName = "Content", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Content { get; set; }
            [XmlElement(ElementName = "SubjectCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string SubjectCode { get; set; }
        }

        /// <summary>
        /// TypeCode is kept as text, so any value deserializes; code that branches on the document
        /// type has to compare strings.
        /// </summary>
        [XmlRoot(ElementName = "ExchangedDocument", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
        public class ExchangedDocument
        {
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "TypeCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string TypeCode { get; set; }
            [XmlElement(ElementName = "IssueDateTime", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public IssueDateTime IssueDateTime { get; set; }
            /// <summary>
            /// Repeated IncludedNote siblings with no wrapper element are collected into this list
            /// in document order.
            /// </summary>
            [XmlElement(ElementName = "IncludedNote", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public List<IncludedNote> IncludedNote { get; set; }

        }

        /// <summary>
        /// LineID stays a string, so a line number such as "001" keeps its leading zeros.
        /// </summary>
        [XmlRoot(ElementName = "AssociatedDocumentLineDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class AssociatedDocumentLineDocument
        {
            [XmlElement(ElementName = "LineID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string LineID { get; set; }
        }

        /// <summary>
        /// Both parts are parsed as numbers. schemeID must be an integer and the text must be a
        /// valid xs:double, or deserialization throws. The text is held as a number, so "0012"
        /// becomes 12 and leading zeros are gone.
        /// </summary>
        [XmlRoot(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class GlobalID
        {
            [XmlAttribute(AttributeName = "schemeID")]
            public int SchemeID { get; set; }
            [XmlText]
            public double Text { get; set; }
        }

        [XmlRoot(ElementName = "ApplicableProductCharacteristic", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ApplicableProductCharacteristic
        {
            [XmlElement(ElementName = "Description", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Description { get; set; }
            [XmlElement(ElementName = "Value", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Value { get; set; }
        }

        /// <summary>
        /// Describes one product on an invoice line; identifiers come as GlobalID (numeric) or
        /// SellerAssignedID and BuyerAssignedID.
        /// </summary>
        [XmlRoot(ElementName = "SpecifiedTradeProduct", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedTradeProduct
        {
            [XmlElement(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GlobalID GlobalID { get; set; }
            [XmlElement(ElementName = "SellerAssignedID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string SellerAssignedID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "ApplicableProductCharacteristic", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ApplicableProductCharacteristic ApplicableProductCharacteristic { get; set; }
            [XmlElement(ElementName = "Description", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Description { get; set; }
            [XmlElement(ElementName = "BuyerAssignedID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public object BuyerAssignedID { get; set; }
            /// <summary>
            /// Repeated IncludedReferencedProduct siblings are gathered into this list, each with
            /// its own identifiers and UnitQuantity.
            /// </summary>
            [XmlElement(ElementName = "IncludedReferencedProduct", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public List<IncludedReferencedProduct> IncludedReferencedProduct { get; set; }
        }

        /// <summary>
        /// ChargeAmount is parsed as xs:double, so text such as "12,50" with a comma makes
        /// deserialization throw, while "12.50" gives 12.5. A missing element leaves 0.
        /// </summary>
        [XmlRoot(ElementName = "GrossPriceProductTradePrice", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class GrossPriceProductTradePrice
        {
            [XmlElement(ElementName = "ChargeAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double ChargeAmount { get; set; }
            /// <summary>
            /// Price-level allowances and charges are listed under the gross price, not under the
            /// line settlement.
            /// </summary>
            [XmlElement(ElementName = "AppliedTradeAllowanceCharge", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public List<AppliedTradeAllowanceCharge> AppliedTradeAllowanceCharge { get; set; }
        }

        /// <summary>
        /// Unlike the gross price, this ChargeAmount stays text, so code that compares net with
        /// gross must parse it first.
        /// </summary>
        [XmlRoot(ElementName = "NetPriceProductTradePrice", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class NetPriceProductTradePrice
        {
            [XmlElement(ElementName = "ChargeAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ChargeAmount { get; set; }
        }

        [XmlRoot(ElementName = "SpecifiedLineTradeAgreement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedLineTradeAgreement
        {
            [XmlElement(ElementName = "GrossPriceProductTradePrice", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GrossPriceProductTradePrice GrossPriceProductTradePrice { get; set; }
            [XmlElement(ElementName = "NetPriceProductTradePrice", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public NetPriceProductTradePrice NetPriceProductTradePrice { get; set; }
        }

        /// <summary>
        /// The quantity text stays a string, while the sibling PackageQuantity is parsed as a
        /// double; the unitCode attribute is kept unchanged in both.
        /// </summary>
        [XmlRoot(ElementName = "BilledQuantity", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class BilledQuantity
        {
            [XmlAttribute(AttributeName = "unitCode")]
            public string UnitCode { get; set; }
            [XmlText]
            public string Text { get; set; }
        }

        /// <summary>
        /// The text is parsed as xs:double, so "2" gives 2.0 and non-numeric text throws.
        /// </summary>
        [XmlRoot(ElementName = "PackageQuantity", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class PackageQuantity
        {
            [XmlAttribute(AttributeName = "unitCode")]
            public string UnitCode { get; set; }
            [XmlText]
            public double Text { get; set; }
        }

        [XmlRoot(ElementName = "SpecifiedLineTradeDelivery", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedLineTradeDelivery
        {
            [XmlElement(ElementName = "BilledQuantity", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public BilledQuantity BilledQuantity { get; set; }
            [XmlElement(ElementName = "PackageQuantity", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PackageQuantity PackageQuantity { get; set; }
        }

        /// <summary>
        /// The same type serves both the single per-line tax and the list of header taxes. On a
        /// line, the header-only amount fields simply stay 0 when their elements are absent.
        /// </summary>
        [XmlRoot(ElementName = "ApplicableTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ApplicableTradeTax
        {
            [XmlElement(ElementName = "TypeCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string TypeCode { get; set; }
            [XmlElement(ElementName = "CategoryCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CategoryCode { get; set; }
            /// <summary>
            /// Parsed as a decimal in invariant format, which keeps the written scale: "19.00"
            /// becomes 19.00m, while "19,00" throws. A missing element reads as 0.
            /// </summary>
            [XmlElement(ElementName = "RateApplicablePercent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal RateApplicablePercent { get; set; }
            /// <summary>
            /// Kept as text, while BasisAmount next to it is a decimal; summing tax amounts
            /// requires parsing each one.
            /// </summary>
            [XmlElement(ElementName = "CalculatedAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CalculatedAmount { get; set; }
            /// <summary>
            /// A decimal with a default of 0, so a tax entry without BasisAmount cannot be told
            /// apart from one that states 0.
            /// </summary>
            [XmlElement(ElementName = "BasisAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal BasisAmount { get; set; }
            [XmlElement(ElementName = "LineTotalBasisAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal LineTotalBasisAmount { get; set; }
            [XmlElement(ElementName = "AllowanceChargeBasisAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal AllowanceChargeBasisAmount { get; set; }
        }

        /// <summary>
        /// The line total stays a string, unlike the header LineTotalAmount, which is parsed as a
        /// decimal.
        /// </summary>
        [XmlRoot(ElementName = "SpecifiedTradeSettlementLineMonetarySummation", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedTradeSettlementLineMonetarySummation
        {
            [XmlElement(ElementName = "LineTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string LineTotalAmount { get; set; }
        }

        /// <summary>
        /// Each line keeps at most one tax entry object here, since the property is not a list.
        /// </summary>
        [XmlRoot(ElementName = "SpecifiedLineTradeSettlement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedLineTradeSettlement
        {
            [XmlElement(ElementName = "ApplicableTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ApplicableTradeTax ApplicableTradeTax { get; set; }
            [XmlElement(ElementName = "SpecifiedTradeSettlementLineMonetarySummation", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedTradeSettlementLineMonetarySummation SpecifiedTradeSettlementLineMonetarySummation { get; set; }
        }

        /// <summary>
        /// Each IncludedSupplyChainTradeLineItem element becomes one of these objects in the
        /// transaction's list, which is the list later exposed as Invoice.items.
        /// </summary>
        [XmlRoot(ElementName = "IncludedSupplyChainTradeLineItem", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class IncludedSupplyChainTradeLineItem
        {
            [XmlElement(ElementName = "AssociatedDocumentLineDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public AssociatedDocumentLineDocument AssociatedDocumentLineDocument { get; set; }
            [XmlElement(ElementName = "SpecifiedTradeProduct", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedTradeProduct SpecifiedTradeProduct { get; set; }
            [XmlElement(ElementName = "SpecifiedLineTradeAgreement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedLineTradeAgreement SpecifiedLineTradeAgreement { get; set; }
            [XmlElement(ElementName = "SpecifiedLineTradeDelivery", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedLineTradeDelivery SpecifiedLineTradeDelivery { get; set; }
            [XmlElement(ElementName = "SpecifiedLineTradeSettlement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedLineTradeSettlement SpecifiedLineTradeSettlement { get; set; }
        }

        /// <summary>
        /// Same shape as TestIndicator: the boolean comes from an Indicator child in the
        /// UnqualifiedDataType namespace, and it reads false when that child is missing.
        /// </summary>
        [XmlRoot(ElementName = "ChargeIndicator", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ChargeIndicator
        {
            [XmlElement(ElementName = "Indicator", Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
            public bool Indicator { get; set; }
        }

        /// <summary>
        /// The price-level variant, where ActualAmount is parsed as a double; the header-level
        /// SpecifiedTradeAllowanceCharge keeps its ActualAmount as text instead.
        /// </summary>
        [XmlRoot(ElementName = "AppliedTradeAllowanceCharge", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class AppliedTradeAllowanceCharge
        {
            [XmlElement(ElementName = "ChargeIndicator", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ChargeIndicator ChargeIndicator { get; set; }
            [XmlElement(ElementName = "ActualAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double ActualAmount { get; set; }
            [XmlElement(ElementName = "Reason", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Reason { get; set; }
        }
        /// <summary>
        /// The text is parsed as xs:double and unitCode is kept as an unchecked string.
        /// </summary>
        [XmlRoot(ElementName = "UnitQuantity", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class UnitQuantity
        {
            [XmlAttribute(AttributeName = "unitCode")]
            public string UnitCode { get; set; }
            [XmlText]
            public double Text { get; set; }
        }

        /// <summary>
        /// A sub-product inside SpecifiedTradeProduct; its GlobalID follows the same numeric
        /// parsing as other GlobalID elements.
        /// </summary>
        [XmlRoot(ElementName = "IncludedReferencedProduct", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class IncludedReferencedProduct
        {
            [XmlElement(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GlobalID GlobalID { get; set; }
            [XmlElement(ElementName = "SellerAssignedID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string SellerAssignedID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "UnitQuantity", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public UnitQuantity UnitQuantity { get; set; }
        }

        /// <summary>
        /// Holds the phone number as free text; no format is enforced.
        /// </summary>
        [XmlRoot(ElementName = "TelephoneUniversalCommunication", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class TelephoneUniversalCommunication
        {
            [XmlElement(ElementName = "CompleteNumber", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CompleteNumber { get; set; }
        }

        /// <summary>
        /// URIID carries the e-mail address as plain text.
        /// </summary>
        [XmlRoot(ElementName = "EmailURIUniversalCommunication", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class EmailURIUniversalCommunication
        {
            [XmlElement(ElementName = "URIID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string URIID { get; set; }
        }

        /// <summary>
        /// Used by both the seller and the ship-to party; each communication channel is its own
        /// nested object, so it is null when absent.
        /// </summary>
        [XmlRoot(ElementName = "DefinedTradeContact", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class DefinedTradeContact
        {
            [XmlElement(ElementName = "TelephoneUniversalCommunication", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public TelephoneUniversalCommunication TelephoneUniversalCommunication { get; set; }
            [XmlElement(ElementName = "EmailURIUniversalCommunication", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public EmailURIUniversalCommunication EmailURIUniversalCommunication { get; set; }
            [XmlElement(ElementName = "DepartmentName", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string DepartmentName { get; set; }
        }

        /// <summary>
        /// Every field is a string and none is validated, so CountryID can hold any text and absent
        /// lines stay null.
        /// </summary>
        [XmlRoot(ElementName = "PostalTradeAddress", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class PostalTradeAddress
        {
            [XmlElement(ElementName = "PostcodeCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string PostcodeCode { get; set; }
            [XmlElement(ElementName = "LineOne", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string LineOne { get; set; }
            [XmlElement(ElementName = "LineTwo", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string LineTwo { get; set; }
            [XmlElement(ElementName = "CityName", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CityName { get; set; }
            [XmlElement(ElementName = "CountryID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CountryID { get; set; }
        }

        /// <summary>
        /// An identifier that keeps its schemeID attribute next to the text, both as strings. It
        /// differs from the string-typed ID properties on the party classes, which drop any
        /// attribute.
        /// </summary>
        [XmlRoot(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ID
        {
            [XmlAttribute(AttributeName = "schemeID")]
            public string SchemeID { get; set; }
            [XmlText]
            public string Text { get; set; }
        }

        [XmlRoot(ElementName = "SpecifiedTaxRegistration", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedTaxRegistration
        {
            /// <summary>
            /// The property and its type share the name ID; inside this class, ID refers to the
            /// nested ID type when used as a type and to the property when used as a value.
            /// </summary>
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ID ID { get; set; }
        }

        /// <summary>
        /// Property names differ from the XML names (Iban is read from IBANID). Renaming a property
        /// is harmless, but changing ElementName changes which element gets read.
        /// </summary>
        [XmlRoot(ElementName = "PayeePartyCreditorFinancialAccount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class PayeePartyCreditorFinancialAccount
        {
            [XmlElement(ElementName = "IBANID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Iban { get; set; }
            [XmlElement(ElementName = "AccountName", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string AccountName { get; set; }
        }

        /// <summary>
        /// The BIC comes from the BICID element and is kept as text.
        /// </summary>
        [XmlRoot(ElementName = "PayeeSpecifiedCreditorFinancialInstitution", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class PayeeSpecifiedCreditorFinancialInstitution
        {
            [XmlElement(ElementName = "BICID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Bic { get; set; }
        }

        /// <summary>
        /// The seller carries more detail than the buyer class, namely a contact and a tax
        /// registration. Its ID is a plain string, while GlobalID goes through numeric parsing.
        /// </summary>
        [XmlRoot(ElementName = "SellerTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SellerTradeParty
        {
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ID { get; set; }
            [XmlElement(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GlobalID GlobalID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "DefinedTradeContact", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public DefinedTradeContact DefinedTradeContact { get; set; }
            [XmlElement(ElementName = "PostalTradeAddress", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PostalTradeAddress PostalTradeAddress { get; set; }
            [XmlElement(ElementName = "SpecifiedTaxRegistration", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedTaxRegistration SpecifiedTaxRegistration { get; set; }
        }

        /// <summary>
        /// Has the same fields as SellerTradeParty except for the contact and tax registration, so
        /// any such elements under a buyer are skipped.
        /// </summary>
        [XmlRoot(ElementName = "BuyerTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class BuyerTradeParty
        {
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ID { get; set; }
            [XmlElement(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GlobalID GlobalID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "PostalTradeAddress", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PostalTradeAddress PostalTradeAddress { get; set; }
        }

        /// <summary>
        /// AttachmentBinaryObject is typed as a string here, so only the element's text is
        /// captured; its filename and mimeCode attributes are not mapped for order references.
        /// </summary>
        [XmlRoot(ElementName = "BuyerOrderReferencedDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class BuyerOrderReferencedDocument
        {
            [XmlElement(ElementName = "IssuerAssignedID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string IssuerAssignedID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "AttachmentBinaryObject", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string AttachmentBinaryObject { get; set; }
        }

        /// <summary>
        /// TypeCode is parsed as an int, so a non-numeric code throws and a missing one reads 0.
        /// The attachment uses the richer AttachmentBinaryObject class, which keeps its attributes.
        /// </summary>
        [XmlRoot(ElementName = "AdditionalReferencedDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class AdditionalReferencedDocument
        {
            [XmlElement(ElementName = "IssuerAssignedID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string IssuerAssignedID { get; set; }
            [XmlElement(ElementName = "TypeCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public int TypeCode { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "AttachmentBinaryObject", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public AttachmentBinaryObject AttachmentBinaryObject { get; set; }
        }
        /// <summary>
        /// Has no XmlRoot because it is only reached as a member. Both attributes are unqualified,
        /// and the text content, which may be large, is kept as one undecoded string.
        /// </summary>
        public class AttachmentBinaryObject
        {
            [XmlAttribute("filename")]
            public string FileName { get; set; }
            [XmlAttribute("mimeCode")]
            public string MimeCode { get; set; }
            [XmlText]
            public string Text { get; set; }
        }

        /// <summary>
        /// The two referenced-document properties are arrays filled from repeated sibling elements
        /// with no wrapper.
        /// </summary>
        [XmlRoot(ElementName = "ApplicableHeaderTradeAgreement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ApplicableHeaderTradeAgreement
        {
            [XmlElement(ElementName = "SellerTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SellerTradeParty SellerTradeParty { get; set; }
            [XmlElement(ElementName = "BuyerTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public BuyerTradeParty BuyerTradeParty { get; set; }
            [XmlElement(ElementName = "BuyerOrderReferencedDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public BuyerOrderReferencedDocument[] BuyerOrderReferencedDocument { get; set; }
            [XmlElement(ElementName = "AdditionalReferencedDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public AdditionalReferencedDocument[] AdditionalReferencedDocument { get; set; }
        }

        /// <summary>
        /// Feeds Invoice.shipping; it carries its own contact and address, separate from the
        /// buyer's.
        /// </summary>
        [XmlRoot(ElementName = "ShipToTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ShipToTradeParty
        {
            [XmlElement(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GlobalID GlobalID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "DefinedTradeContact", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public DefinedTradeContact DefinedTradeContact { get; set; }
            [XmlElement(ElementName = "PostalTradeAddress", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PostalTradeAddress PostalTradeAddress { get; set; }
        }

        /// <summary>
        /// Another wrapper around DateTimeString, used for the actual delivery date.
        /// </summary>
        [XmlRoot(ElementName = "OccurrenceDateTime", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class OccurrenceDateTime
        {
            [XmlElement(ElementName = "DateTimeString", Namespace = "urn:un:unece:uncefact:data:standard:UnqualifiedDataType:100")]
            public DateTimeString DateTimeString { get; set; }
        }

        [XmlRoot(ElementName = "ActualDeliverySupplyChainEvent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ActualDeliverySupplyChainEvent
        {
            [XmlElement(ElementName = "OccurrenceDateTime", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public OccurrenceDateTime OccurrenceDateTime { get; set; }
        }

        [XmlRoot(ElementName = "DeliveryNoteReferencedDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class DeliveryNoteReferencedDocument
        {
            [XmlElement(ElementName = "IssuerAssignedID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string IssuerAssignedID { get; set; }
        }

        /// <summary>
        /// Holds the ship-to party, the delivery event and the delivery note reference; only
        /// ShipToTradeParty is copied into an Invoice shortcut.
        /// </summary>
        [XmlRoot(ElementName = "ApplicableHeaderTradeDelivery", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ApplicableHeaderTradeDelivery

        {
            [XmlElement(ElementName = "ShipToTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ShipToTradeParty ShipToTradeParty { get; set; }
            [XmlElement(ElementName = "ActualDeliverySupplyChainEvent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ActualDeliverySupplyChainEvent ActualDeliverySupplyChainEvent { get; set; }
            [XmlElement(ElementName = "DeliveryNoteReferencedDocument", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public DeliveryNoteReferencedDocument DeliveryNoteReferencedDocument { get; set; }
        }

        /// <summary>
        /// Feeds Invoice.inv; unlike the buyer, it is read from the settlement node, not the
        /// agreement node.
        /// </summary>
        [XmlRoot(ElementName = "InvoiceeTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class InvoiceeTradeParty
        {
            [XmlElement(ElementName = "ID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ID { get; set; }
            [XmlElement(ElementName = "GlobalID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public GlobalID GlobalID { get; set; }
            [XmlElement(ElementName = "Name", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Name { get; set; }
            [XmlElement(ElementName = "PostalTradeAddress", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PostalTradeAddress PostalTradeAddress { get; set; }
        }

        /// <summary>
        /// RateApplicablePercent is a string here, while ApplicableTradeTax parses the same element
        /// as a decimal and AppliedTradeTax parses it as a double.
        /// </summary>
        [XmlRoot(ElementName = "CategoryTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class CategoryTradeTax
        {
            [XmlElement(ElementName = "TypeCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string TypeCode { get; set; }
            [XmlElement(ElementName = "CategoryCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CategoryCode { get; set; }
            [XmlElement(ElementName = "RateApplicablePercent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string RateApplicablePercent { get; set; }
        }

        /// <summary>
        /// Mixes types: CalculationPercent and BasisAmount are parsed as doubles, but ActualAmount
        /// stays text. Absent numeric fields read 0 and the absent amount reads null.
        /// </summary>
        [XmlRoot(ElementName = "SpecifiedTradeAllowanceCharge", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedTradeAllowanceCharge
        {
            [XmlElement(ElementName = "ChargeIndicator", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ChargeIndicator ChargeIndicator { get; set; }
            [XmlElement(ElementName = "CalculationPercent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double CalculationPercent { get; set; }
            [XmlElement(ElementName = "BasisAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double BasisAmount { get; set; }
            [XmlElement(ElementName = "ActualAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string ActualAmount { get; set; }
            [XmlElement(ElementName = "Reason", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Reason { get; set; }
            [XmlElement(ElementName = "CategoryTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public CategoryTradeTax CategoryTradeTax { get; set; }
        }

        /// <summary>
        /// The tax on a logistics charge, with its rate parsed as xs:double.
        /// </summary>
        [XmlRoot(ElementName = "AppliedTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class AppliedTradeTax
        {
            [XmlElement(ElementName = "TypeCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string TypeCode { get; set; }
            [XmlElement(ElementName = "CategoryCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string CategoryCode { get; set; }
            [XmlElement(ElementName = "RateApplicablePercent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double RateApplicablePercent { get; set; }
        }

        /// <summary>
        /// Only a single logistics charge object is held, since the property on the settlement is
        /// not a list.
        /// </summary>
        [XmlRoot(ElementName = "SpecifiedLogisticsServiceCharge", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedLogisticsServiceCharge
        {
            [XmlElement(ElementName = "Description", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Description { get; set; }
            [XmlElement(ElementName = "AppliedAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double AppliedAmount { get; set; }
            [XmlElement(ElementName = "AppliedTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public AppliedTradeTax AppliedTradeTax { get; set; }
        }

        /// <summary>
        /// The text must be a whole number: "14" gives 14, while "14.5" or an empty text throws.
        /// unitCode is kept as it appears.
        /// </summary>
        [XmlRoot(ElementName = "BasisPeriodMeasure", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class BasisPeriodMeasure
        {
            [XmlAttribute(AttributeName = "unitCode")]
            public string UnitCode { get; set; }
            [XmlText]
            public int Text { get; set; }
        }

        /// <summary>
        /// Pairs the discount period with CalculationPercent, which is parsed as a double and reads
        /// 0 when missing.
        /// </summary>
        [XmlRoot(ElementName = "ApplicableTradePaymentDiscountTerms", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ApplicableTradePaymentDiscountTerms
        {
            [XmlElement(ElementName = "BasisPeriodMeasure", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public BasisPeriodMeasure BasisPeriodMeasure { get; set; }
            [XmlElement(ElementName = "CalculationPercent", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public double CalculationPercent { get; set; }
        }

        [XmlRoot(ElementName = "SpecifiedTradePaymentTerms", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedTradePaymentTerms
        {
            [XmlElement(ElementName = "Description", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string Description { get; set; }
            /// <summary>
            /// The DueDateDateTime element is read with DateTimeString's shape, so the format
            /// attribute and text are taken from DueDateDateTime itself, not from a nested element.
            /// </summary>
            [XmlElement(ElementName = "DueDateDateTime", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public DateTimeString DueDate { get; set; }
            [XmlElement(ElementName = "DirectDebitMandateID", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string DirectDebitMandateID { get; set; }
            [XmlElement(ElementName = "ApplicableTradePaymentDiscountTerms", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ApplicableTradePaymentDiscountTerms ApplicableTradePaymentDiscountTerms { get; set; }
        }

        /// <summary>
        /// A currency-tagged amount: &lt;TaxTotalAmount
        /// currencyID="EUR"&gt;19.00&lt;/TaxTotalAmount&gt; gives CurrencyID "EUR" and Text 19.00m.
        /// Text that is not a decimal throws.
        /// </summary>
        [XmlRoot(ElementName = "TaxTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class TaxTotalAmount
        {
            [XmlAttribute(AttributeName = "currencyID")]
            public string CurrencyID { get; set; }
            [XmlText]
            public decimal Text { get; set; }
        }

        /// <summary>
        /// All totals except the tax total are bare decimals with no currency attribute mapped. Any
        /// total whose element is missing reads 0, so a missing GrandTotalAmount cannot be told
        /// apart from a zero grand total.
        /// </summary>
        [XmlRoot(ElementName = "SpecifiedTradeSettlementHeaderMonetarySummation", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class SpecifiedTradeSettlementHeaderMonetarySummation
        {
            [XmlElement(ElementName = "LineTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal LineTotalAmount { get; set; }
            [XmlElement(ElementName = "ChargeTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal ChargeTotalAmount { get; set; }
            [XmlElement(ElementName = "AllowanceTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal AllowanceTotalAmount { get; set; }
            [XmlElement(ElementName = "TaxBasisTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal TaxBasisTotalAmount { get; set; }
            [XmlElement(ElementName = "TaxTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public TaxTotalAmount TaxTotalAmount { get; set; }
            [XmlElement(ElementName = "GrandTotalAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal GrandTotalAmount { get; set; }
            [XmlElement(ElementName = "DuePayableAmount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public decimal DuePayableAmount { get; set; }
        }

        /// <summary>
        /// The header settlement is the node handed whole to ReceiptTotal, and its
        /// ApplicableTradeTax list becomes Invoice.vats.
        /// </summary>
        [XmlRoot(ElementName = "ApplicableHeaderTradeSettlement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
        public class ApplicableHeaderTradeSettlement
        {
            [XmlElement(ElementName = "InvoiceCurrencyCode", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public string InvoiceCurrencyCode { get; set; }
            [XmlElement(ElementName = "InvoiceeTradeParty", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public InvoiceeTradeParty InvoiceeTradeParty { get; set; }
            /// <summary>
            /// Repeated ApplicableTradeTax siblings gathered in document order; this same list
            /// instance is exposed as Invoice.vats.
            /// </summary>
            [XmlElement(ElementName = "ApplicableTradeTax", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public List<ApplicableTradeTax> ApplicableTradeTax { get; set; }
            [XmlElement(ElementName = "SpecifiedTradeAllowanceCharge", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public List<SpecifiedTradeAllowanceCharge> SpecifiedTradeAllowanceCharge { get; set; }
            [XmlElement(ElementName = "SpecifiedLogisticsServiceCharge", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedLogisticsServiceCharge SpecifiedLogisticsServiceCharge { get; set; }
            [XmlElement(ElementName = "SpecifiedTradePaymentTerms", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedTradePaymentTerms SpecifiedTradePaymentTerms { get; set; }
            [XmlElement(ElementName = "SpecifiedTradeSettlementHeaderMonetarySummation", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedTradeSettlementHeaderMonetarySummation SpecifiedTradeSettlementHeaderMonetarySummation { get; set; }
            /// <summary>
            /// Source of Invoice.accountInfo; it holds one payment-means object, so only one
            /// account and one institution are modelled.
            /// </summary>
            [XmlElement(ElementName = "SpecifiedTradeSettlementPaymentMeans", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public SpecifiedTradeSettlementPaymentMeans SpecifiedTradeSettlementPaymentMeans { get; set; }
        }

        [XmlRoot(ElementName = "SpecifiedTradeSettlementPaymentMeans", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
        public class SpecifiedTradeSettlementPaymentMeans
        {
            /// <summary>
            /// The property name leaves out the Payee prefix, but the element read is
            /// PayeePartyCreditorFinancialAccount, as given in the attribute.
            /// </summary>
            [XmlElement(ElementName = "PayeePartyCreditorFinancialAccount", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PayeePartyCreditorFinancialAccount CreditorFinancialAccount { get; set; }
            [XmlElement(ElementName = "PayeeSpecifiedCreditorFinancialInstitution", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public PayeeSpecifiedCreditorFinancialInstitution PayeeSpecifiedCreditorFinancialInstitution { get; set; }
        }

        /// <summary>
        /// The middle layer of the tree: one list of line items plus the three header nodes for
        /// agreement, delivery and settlement.
        /// </summary>
        [XmlRoot(ElementName = "SupplyChainTradeTransaction", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
        public class SupplyChainTradeTransaction
        {
            [XmlElement(ElementName = "IncludedSupplyChainTradeLineItem", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public List<IncludedSupplyChainTradeLineItem> IncludedSupplyChainTradeLineItem { get; set; }
            [XmlElement(ElementName = "ApplicableHeaderTradeAgreement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ApplicableHeaderTradeAgreement ApplicableHeaderTradeAgreement { get; set; }
            [XmlElement(ElementName = "ApplicableHeaderTradeDelivery", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ApplicableHeaderTradeDelivery ApplicableHeaderTradeDelivery { get; set; }
            [XmlElement(ElementName = "ApplicableHeaderTradeSettlement", Namespace = "urn:un:unece:uncefact:data:standard:ReusableAggregateBusinessInformationEntity:100")]
            public ApplicableHeaderTradeSettlement ApplicableHeaderTradeSettlement { get; set; }
        }

        /// <summary>
        /// When the tree is deserialized with this type as the root, the document element must be
        /// CrossIndustryInvoice in the CrossIndustryInvoice:100 namespace. Any other root name or
        /// namespace makes XmlSerializer throw an InvalidOperationException.
        /// </summary>
        [XmlRoot(ElementName = "CrossIndustryInvoice", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
        public class CrossIndustryInvoice
        {
            [XmlElement(ElementName = "ExchangedDocumentContext", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
            public ExchangedDocumentContext ExchangedDocumentContext { get; set; }
            [XmlElement(ElementName = "ExchangedDocument", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
            public ExchangedDocument ExchangedDocument { get; set; }
            [XmlElement(ElementName = "SupplyChainTradeTransaction", Namespace = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100")]
            public SupplyChainTradeTransaction SupplyChainTradeTransaction { get; set; }
            /// <summary>
            /// These five attributes are bound to the reserved xmlns namespace, so they relate to
            /// the rsm, qdt, ram, xs and udt prefix declarations rather than to invoice data.
            /// </summary>
            [XmlAttribute(AttributeName = "rsm", Namespace = "http://www.w3.org/2000/xmlns/")]
            public string Rsm { get; set; }
            [XmlAttribute(AttributeName = "qdt", Namespace = "http://www.w3.org/2000/xmlns/")]
            public string Qdt { get; set; }
            [XmlAttribute(AttributeName = "ram", Namespace = "http://www.w3.org/2000/xmlns/")]
            public string Ram { get; set; }
            [XmlAttribute(AttributeName = "xs", Namespace = "http://www.w3.org/2000/xmlns/")]
            public string Xs { get; set; }
            [XmlAttribute(AttributeName = "udt", Namespace = "http://www.w3.org/2000/xmlns/")]
            public string Udt { get; set; }
            /// <summary>
            /// Captures any bare character content placed directly inside the root element; child
            /// elements are unaffected by it.
            /// </summary>
            [XmlText]
            public string Text { get; set; }
        }
    }
}
