/*
 * Maps the parts of a UBL Invoice that the reader uses onto classes that XmlSerializer fills.
 * InvoiceType is the root: each property binds one child element by name in the cac or cbc
 * namespace, and nested classes follow the document's tree down to unqualified value types. These
 * value types take the element text through XmlText, plus named attributes. An element that is
 * absent leaves its property null. A repeated element collects into an array, with no wrapper
 * element.
 */
using System;
using System.Xml.Serialization;

namespace mimevel.einvoice.ubl
{
    // The part of the UBL 2.1 Invoice document (XRechnung UBL syntax) that the reader maps, as
    // XmlSerializer classes. Elements that no member names are skipped when reading.

    internal static class UBLNamespace
    {
        /// <summary>
        /// Namespace of aggregate elements, those that contain child elements, such as
        /// AccountingSupplierParty or TaxTotal.
        /// </summary>
        public const string Cac = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2";
        /// <summary>
        /// Namespace of basic elements, those that carry a single value, such as ID or IssueDate.
        /// </summary>
        public const string Cbc = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2";
        /// <summary>
        /// Namespace of the Invoice root element itself. Deserialization expects the root in
        /// exactly this namespace.
        /// </summary>
        public const string Invoice = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2";
    }

    // Unqualified data types: an element's value with the attributes that are read.

    public class IdentifierType
    {
        /// <summary>
        /// Only the element text is kept. Attributes this class does not declare are ignored by
        /// XmlSerializer.
        /// </summary>
        [XmlText]
        public string Value { get; set; }
    }

    public class TextType
    {
        [XmlText]
        public string Value { get; set; }
    }

    /// <summary>
    /// Same shape as TextType. The subclass only gives Note elements their own type.
    /// </summary>
    public class NoteType : TextType { }

    /// <summary>
    /// Same shape as TextType, used for item descriptions.
    /// </summary>
    public class DescriptionType : TextType { }

    /// <summary>
    /// A money amount with its currency code in an attribute without a namespace, as UBL writes it.
    /// </summary>
    public class AmountType
    {
        [XmlAttribute]
        public string currencyID { get; set; }

        /// <summary>
        /// The text is parsed as xs:decimal with a dot separator: "119.00" becomes 119.00m. Text
        /// that is not a valid decimal makes deserialization fail.
        /// </summary>
        [XmlText]
        public decimal Value { get; set; }
    }

    /// <summary>
    /// A quantity with a unit, used for a period's duration.
    /// </summary>
    public class MeasureType
    {
        [XmlAttribute]
        public string unitCode { get; set; }

        [XmlText]
        public decimal Value { get; set; }
    }

    /// <summary>
    /// A plain number without unit or currency, for example a tax Percent of "19" read as 19m.
    /// </summary>
    public class NumericType
    {
        [XmlText]
        public decimal Value { get; set; }
    }

    public class DateType
    {
        /// <summary>
        /// DataType "date" reads xs:date text such as "2024-03-15" into a DateTime at midnight.
        /// </summary>
        [XmlText(DataType = "date")]
        public DateTime Value { get; set; }
    }

    public class BinaryObjectType
    {
        /// <summary>
        /// Attributes describing an embedded file: its MIME type and its file name.
        /// </summary>
        [XmlAttribute]
        public string mimeCode { get; set; }

        [XmlAttribute]
        public string filename { get; set; }

        /// <summary>
        /// The base64 text of an embedded document is decoded into raw bytes.
        /// </summary>
        [XmlText(DataType = "base64Binary")]
        public byte[] Value { get; set; }
    }

    // Aggregate components.

    [XmlRoot("Invoice", Namespace = UBLNamespace.Invoice)]
    public class InvoiceType
    {
        /// <summary>
        /// The invoice number.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
        /// <summary>
        /// The date the invoice was issued, as an xs:date.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cbc)] public DateType IssueDate { get; set; }
        /// <summary>
        /// Each of the six reference arrays collects every occurrence of its element. An array is
        /// null, not empty, when the element is missing.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public DocumentReferenceType[] DespatchDocumentReference { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public DocumentReferenceType[] ReceiptDocumentReference { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public DocumentReferenceType[] StatementDocumentReference { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public DocumentReferenceType[] OriginatorDocumentReference { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public DocumentReferenceType[] ContractDocumentReference { get; set; }
        /// <summary>
        /// Additional references can carry embedded attachments through
        /// DocumentReferenceType.Attachment.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public DocumentReferenceType[] AdditionalDocumentReference { get; set; }
        /// <summary>
        /// The seller's party, with an optional account id.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public SupplierPartyType AccountingSupplierParty { get; set; }
        /// <summary>
        /// The buyer's party. It holds ids in both directions: the one the customer assigned and
        /// the one the supplier assigned.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public CustomerPartyType AccountingCustomerParty { get; set; }
        /// <summary>
        /// Deliveries may repeat, so the values for each delivery are read into their own element.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public DeliveryType[] Delivery { get; set; }
        /// <summary>
        /// Every PaymentMeans element becomes one entry, each with its own payee account.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public PaymentMeansType[] PaymentMeans { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PaymentTermsType[] PaymentTerms { get; set; }
        /// <summary>
        /// Document-level tax totals. The amount per tax category lies in their subtotals.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public TaxTotalType[] TaxTotal { get; set; }
        /// <summary>
        /// The single set of document totals, from the line sum up to the payable amount.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public MonetaryTotalType LegalMonetaryTotal { get; set; }
        /// <summary>
        /// Invoice lines in document order.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public InvoiceLineType[] InvoiceLine { get; set; }
    }

    /// <summary>
    /// One invoice line: its quantity, net amount, order references, taxes and item.
    /// </summary>
    public class InvoiceLineType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
        /// <summary>
        /// NumericType declares no unitCode, so the quantity's unit is not read, only its number.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cbc)] public NumericType InvoicedQuantity { get; set; }
        /// <summary>
        /// The net amount of the line, with its currency.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType LineExtensionAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public OrderLineReferenceType[] OrderLineReference { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public TaxTotalType[] TaxTotal { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public ItemType Item { get; set; }
    }

    /// <summary>
    /// Points from an invoice line to a line of the order.
    /// </summary>
    public class OrderLineReferenceType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType LineID { get; set; }
    }

    /// <summary>
    /// Description may repeat, while Name is a single element.
    /// </summary>
    public class ItemType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public DescriptionType[] Description { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType Name { get; set; }
        /// <summary>
        /// The buyer's and the seller's article numbers each sit one level down, in an
        /// identification element with its own ID.
        /// </summary>
        [XmlElement(Namespace = UBLNamespace.Cac)] public ItemIdentificationType BuyersItemIdentification { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public ItemIdentificationType SellersItemIdentification { get; set; }
    }

    public class ItemIdentificationType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
    }

    /// <summary>
    /// Wraps the seller's party with the account id the customer assigned.
    /// </summary>
    public class SupplierPartyType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType CustomerAssignedAccountID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PartyType Party { get; set; }
    }

    public class CustomerPartyType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType CustomerAssignedAccountID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType SupplierAssignedAccountID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PartyType Party { get; set; }
    }

    /// <summary>
    /// PartyName and PartyTaxScheme may repeat. The tax scheme's CompanyID holds a tax number.
    /// </summary>
    public class PartyType
    {
        [XmlElement(Namespace = UBLNamespace.Cac)] public PartyTextType[] PartyName { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public AddressType PostalAddress { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PartyTaxSchemeType[] PartyTaxScheme { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public ContactType Contact { get; set; }
    }

    /// <summary>
    /// PartyName wraps the name one level down, so the text lies at PartyName/Name.
    /// </summary>
    public class PartyTextType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType Name { get; set; }
    }

    /// <summary>
    /// Street, number, city, postcode and country as separate elements. Any part may be missing and
    /// stay null.
    /// </summary>
    public class AddressType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType StreetName { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType BuildingNumber { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType CityName { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType PostalZone { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public CountryType Country { get; set; }
    }

    /// <summary>
    /// The country as a code in IdentificationCode, not as a name.
    /// </summary>
    public class CountryType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType IdentificationCode { get; set; }
    }

    public class PartyTaxSchemeType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType CompanyID { get; set; }
    }

    /// <summary>
    /// Contact details, each read as plain text.
    /// </summary>
    public class ContactType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType Name { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType Telephone { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType Telefax { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType ElectronicMail { get; set; }
    }

    /// <summary>
    /// One delivery: its date and where, or to whom, it went. Address, location and party are
    /// alternatives, and any of them may be null.
    /// </summary>
    public class DeliveryType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public DateType ActualDeliveryDate { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public AddressType DeliveryAddress { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public LocationType DeliveryLocation { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PartyType DeliveryParty { get; set; }
    }

    /// <summary>
    /// A delivery location: an identifier and an address.
    /// </summary>
    public class LocationType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public AddressType Address { get; set; }
    }

    /// <summary>
    /// The payment channel code, and the account to pay into.
    /// </summary>
    public class PaymentMeansType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType PaymentChannelCode { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public FinancialAccountType PayeeFinancialAccount { get; set; }
    }

    /// <summary>
    /// The payee account: its identifier, account name and bank branch.
    /// </summary>
    public class FinancialAccountType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType Name { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public BranchType FinancialInstitutionBranch { get; set; }
    }

    /// <summary>
    /// The bank's identifier lies two levels down, at
    /// FinancialInstitutionBranch/FinancialInstitution/ID.
    /// </summary>
    public class BranchType
    {
        [XmlElement(Namespace = UBLNamespace.Cac)] public FinancialInstitutionType FinancialInstitution { get; set; }
    }

    public class FinancialInstitutionType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
    }

    /// <summary>
    /// Payment terms: free-text notes, discount and penalty terms as percent or amount, a due date,
    /// and a period for each.
    /// </summary>
    public class PaymentTermsType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public NoteType[] Note { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public NumericType SettlementDiscountPercent { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public NumericType PenaltySurchargePercent { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType SettlementDiscountAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType PenaltyAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public DateType PaymentDueDate { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PeriodType SettlementPeriod { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public PeriodType PenaltyPeriod { get; set; }
    }

    /// <summary>
    /// A period given by its start and a duration whose unit is in unitCode.
    /// </summary>
    public class PeriodType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public DateType StartDate { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public MeasureType DurationMeasure { get; set; }
    }

    /// <summary>
    /// Only the subtotals are mapped. Any other child of TaxTotal is skipped.
    /// </summary>
    public class TaxTotalType
    {
        [XmlElement(Namespace = UBLNamespace.Cac)] public TaxSubtotalType[] TaxSubtotal { get; set; }
    }

    /// <summary>
    /// One tax category's share: the base amount it applies to and the tax on it.
    /// </summary>
    public class TaxSubtotalType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType TaxableAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType TaxAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public TaxCategoryType TaxCategory { get; set; }
    }

    /// <summary>
    /// The category code and rate of a subtotal, and the scheme it belongs to.
    /// </summary>
    public class TaxCategoryType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public NumericType Percent { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public TaxSchemeType TaxScheme { get; set; }
    }

    /// <summary>
    /// The tax scheme is read through its TaxTypeCode.
    /// </summary>
    public class TaxSchemeType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public TextType TaxTypeCode { get; set; }
    }

    /// <summary>
    /// Every total is optional, and each carries its own currency attribute.
    /// </summary>
    public class MonetaryTotalType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType LineExtensionAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType TaxExclusiveAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType TaxInclusiveAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType AllowanceTotalAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType ChargeTotalAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType PrepaidAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType PayableRoundingAmount { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cbc)] public AmountType PayableAmount { get; set; }
    }

    /// <summary>
    /// A reference to another document by ID, optionally carrying an attachment.
    /// </summary>
    public class DocumentReferenceType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public IdentifierType ID { get; set; }
        [XmlElement(Namespace = UBLNamespace.Cac)] public AttachmentType Attachment { get; set; }
    }

    /// <summary>
    /// An attachment read only as an embedded binary object.
    /// </summary>
    public class AttachmentType
    {
        [XmlElement(Namespace = UBLNamespace.Cbc)] public BinaryObjectType EmbeddedDocumentBinaryObject { get; set; }
    }
}
