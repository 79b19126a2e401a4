/*
 * Turns e-invoice XML in either the CII (ZUGFeRD) structure or UBL into one format-neutral Invoice
 * object. Create accepts a string or a stream. It detects the format, checks the XML against the
 * matching schema and deserializes it. It then hands the typed document to the Invoice constructor
 * for that format. That constructor fans the document out into Seller, Buyer, ReceiptTotal, Item,
 * Payment, PaymentTerm, VAT, Attachment, Shipping and TradeParty objects, and Seller,
 * ReceiptTotal, Item, Payment, PaymentTerm and Shipping each have one constructor per format. The
 * deserialized source object and the raw XML text are both kept on the result, and Create needs a
 * seekable stream because it rewinds before every read.
 */
using System;
using System.Xml.Serialization;
using System.IO;
using System.Text;
using mimevel.einvoice;
using System.Globalization;
using mimevel.common;
using mimevel.einvoice.ubl;
using static mimevel.einvoice.cii.Invoice;

using System.Collections.Generic;
using static mimevel.einvoice.cii.Invoice.CrossIndustryInvoice;
using VAT = mimevel.einvoice.cii.VAT;

namespace mimevel.einvoice
{
    /// <summary>
    /// Flattened invoice filled by one of two constructors; which of CrossIndustryInvoice or
    /// UBLInvoice is set tells a caller which format the data came from.
    /// </summary>
    public class Invoice
    {
        /// <summary>
        /// Stays null when a CII date is not in format "102" or a UBL invoice has no issue date.
        /// </summary>
        public DateOnly? IssueDate { get; set; }

        public string ReceiptNumber { get; set; }

        public string ReceiptName { get; set; }

        public string ReceiptCode { get; set; }

        public Buyer Buyer { get; set; }

        public Seller Seller { get; set; }

        public ReceiptTotal Details { get; set; }

        public Shipping Shipping { get; set; }

        public TradeParty TradeParty { get; set; }

        /// <summary>
        /// The lists start empty so the constructors can Add without null checks, and they stay
        /// empty when the source has no matching data.
        /// </summary>
        public List<Payment> Payments { get; set; } = new List<Payment>();

        public List<PaymentTerm> PaymentTerms { get; set; } = new List<PaymentTerm>();

        public List<Item> Items { get; set; } = new List<Item>();

        public List<VAT> Vats { get; set; } = new List<VAT>();

        public List<Attachment> Attachments { get; set; } = new List<Attachment>();

        /// <summary>
        /// Set only by the CII constructor; null for UBL input.
        /// </summary>
        public CrossIndustryInvoice CrossIndustryInvoice { get; set; }

        /// <summary>
        /// Set only by the UBL constructor; null for CII input.
        /// </summary>
        public InvoiceType UBLInvoice { get; set; }


        /// <summary>
        /// Raw XML text of the invoice; when built through Create it is the whole stream decoded as
        /// UTF-8, and it stays null if the constructor gets null.
        /// </summary>
        public string content { get; set; }
        /// <summary>
        /// A null oInvoice yields an Invoice with empty lists and null parts, with only content
        /// possibly set.
        /// </summary>
        public Invoice(cii.Invoice.CrossIndustryInvoice oInvoice, string strContent)
        {
            if (oInvoice != null)
            {
                // Seller and ReceiptTotal are built even when the source part is null; their CII
                // initializers check for null and then leave every field unset.
                this.Seller = new Seller(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeAgreement?.SellerTradeParty);
                this.Buyer = new Buyer(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeAgreement?.BuyerTradeParty);
                this.Details = new ReceiptTotal(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement);
                // The CII path always adds exactly one Payment, built from the header payment
                // means through AccountInfo, whether or not the document carries bank data.
                this.Payments.Add(new Payment(new cii.AccountInfo(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.SpecifiedTradeSettlementPaymentMeans)));
                // CII carries at most one payment terms block here, so PaymentTerms gets zero or
                // one entry.
                if (oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.SpecifiedTradePaymentTerms != null)
                {
                    this.PaymentTerms.Add(new PaymentTerm(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.SpecifiedTradePaymentTerms));
                }
                // Each trade line item becomes one Item, in document order.
                foreach (IncludedSupplyChainTradeLineItem item in oInvoice?.SupplyChainTradeTransaction?.IncludedSupplyChainTradeLineItem)
                {
                    this.Items.Add(new Item(item));
                }
                if (oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.ApplicableTradeTax != null)
                {
                    foreach (ApplicableTradeTax tax in oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.ApplicableTradeTax)
                    {
                        this.Vats.Add(new VAT(tax));
                    }
                }
                if (oInvoice?.ExchangedDocument != null)
                {
                    // Attachments come from the agreement's additional referenced documents.
                    this.Attachments.AddRange(Attachment.GetAttachments(oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeAgreement?.AdditionalReferencedDocument));
                }
                // Shipping stays null unless a ship-to party is present.
                if (oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeDelivery?.ShipToTradeParty != null)
                {
                    this.Shipping = new Shipping(oInvoice.SupplyChainTradeTransaction.ApplicableHeaderTradeDelivery.ShipToTradeParty);
                }
                // The invoicee party, when present, becomes TradeParty; otherwise it stays null.
                if (oInvoice?.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.InvoiceeTradeParty != null)
                {
                    this.TradeParty = new TradeParty(oInvoice.SupplyChainTradeTransaction?.ApplicableHeaderTradeSettlement?.InvoiceeTradeParty);
                }

                // Keeping the deserialized document lets callers reach fields that this class does
                // not map.
                this.CrossIndustryInvoice = oInvoice;
                if (oInvoice.ExchangedDocument != null)
                {
                    // Only format code "102" is parsed, which the code reads as an eight-digit
                    // yyyyMMdd string; any other format leaves IssueDate null.
                    if (oInvoice.ExchangedDocument.IssueDateTime?.DateTimeString?.Format == "102")
                        this.IssueDate = DateOnly.ParseExact(oInvoice.ExchangedDocument.IssueDateTime.DateTimeString.Text, "yyyyMMdd");


                }
                // Number, name and type code all come from the exchanged-document header; name and
                // code are filled only on this path.
                this.ReceiptNumber = oInvoice.ExchangedDocument.ID;
                this.ReceiptName = oInvoice.ExchangedDocument?.Name;
                this.ReceiptCode = oInvoice.ExchangedDocument?.TypeCode;


            }
            if (strContent != null)
            {
                this.content = strContent;
            }
        }

        /// <summary>
        /// UBL counterpart of the CII constructor, and a null oInvoice again leaves everything
        /// empty except content.
        /// </summary>
        public Invoice(ubl.InvoiceType oInvoice, string strContent)
        {
            if (oInvoice != null)
            {
                this.Seller = new Seller(oInvoice.AccountingSupplierParty);
                this.Buyer = new Buyer(oInvoice.AccountingCustomerParty);
                // UBL document totals come from LegalMonetaryTotal rather than from the settlement
                // block.
                this.Details = new ReceiptTotal(oInvoice.LegalMonetaryTotal);
                // Item throws ArgumentException for a line with more than one tax total or
                // subtotal, and that exception escapes this constructor and Create.
                foreach (var item in oInvoice.InvoiceLine)
                {
                    this.Items.Add(new Item(item));
                }
                // Every subtotal of every tax total becomes its own VAT, so two totals with two
                // and one subtotals give three entries.
                if (oInvoice.TaxTotal != null)
                {
                    foreach (var tax in oInvoice.TaxTotal)
                    {
                        if (tax.TaxSubtotal != null)
                        {
                            foreach (var taxsubtotal in tax.TaxSubtotal)
                            {
                                this.Vats.Add(new VAT(taxsubtotal));
                            }

                        }
                    }
                }
                // Only the first delivery is mapped, and additional deliveries are ignored.
                if (oInvoice.Delivery != null && oInvoice.Delivery.Length > 0)
                {
                    this.Shipping = new Shipping(oInvoice.Delivery[0]);
                }

                // Attachments are gathered from six kinds of document reference, appended in this
                // fixed order.
                this.Attachments.AddRange(Attachment.GetAttachments(oInvoice.DespatchDocumentReference));
                this.Attachments.AddRange(Attachment.GetAttachments(oInvoice.ReceiptDocumentReference));
                this.Attachments.AddRange(Attachment.GetAttachments(oInvoice.StatementDocumentReference));
                this.Attachments.AddRange(Attachment.GetAttachments(oInvoice.OriginatorDocumentReference));
                this.Attachments.AddRange(Attachment.GetAttachments(oInvoice.ContractDocumentReference));
                this.Attachments.AddRange(Attachment.GetAttachments(oInvoice.AdditionalDocumentReference));

                // Each payment means adds a Payment, and one whose channel is not IBAN still adds
                // an entry with null fields.
                if (oInvoice.PaymentMeans != null)
                {
                    foreach (PaymentMeansType pm in oInvoice.PaymentMeans)
                    {
                        Payments.Add(new Payment(pm));
                    }
                }
                // Every UBL payment terms element becomes its own PaymentTerm.
                if (oInvoice.PaymentTerms != null)
                {
                    foreach (PaymentTermsType pm in oInvoice.PaymentTerms)
                    {
                        PaymentTerms.Add(new PaymentTerm(pm));
                    }
                }

                this.UBLInvoice = oInvoice;
                // The time part of the UBL issue date is dropped.
                if (oInvoice.IssueDate != null)
                    this.IssueDate = DateOnly.FromDateTime(oInvoice.IssueDate.Value);
                // UBL fills only ReceiptNumber; ReceiptName and ReceiptCode stay null.
                this.ReceiptNumber = oInvoice.ID.Value;

            }
            if (strContent != null)
            {
                this.content = strContent;
            }
        }


        /// <summary>
        /// Encodes the text as UTF-8 into a MemoryStream, which is seekable as the stream overload
        /// requires.
        /// </summary>
        public static Invoice? Create(string content)
        {

            return (Create(new MemoryStream(Encoding.UTF8.GetBytes(content))));

        }
        /// <summary>
        /// Tries CII first and then UBL, and returns null when neither format is detected,
        /// validated and deserialized.
        /// </summary>
        public static Invoice? Create(Stream content)
        {
            // Detection, validation, deserialization and copying each read from the current
            // position, so the stream is rewound before each of them.
            content.Seek(0, SeekOrigin.Begin);
            EInvoiceXSDChecker.ZugferdType zugferdType = EInvoiceXSDChecker.DetermineZugferdType(content);
            content.Seek(0, SeekOrigin.Begin);
            EInvoiceXMLSerializer receiptSerializer = new EInvoiceXMLSerializer();

            // A detected CII type that fails schema validation falls through to the UBL attempt
            // instead of returning.
            if (zugferdType != EInvoiceXSDChecker.ZugferdType.UNKNOWN && EInvoiceXSDChecker.ValidateXML(content, zugferdType))
            {
                content.Seek(0, SeekOrigin.Begin);
                // The generic deserializer's result is cast with "as", so a root of another type
                // gives null and also falls through to UBL.
                cii.Invoice.CrossIndustryInvoice? ReceiptCCI = receiptSerializer.Deserialize(content) as cii.Invoice.CrossIndustryInvoice;
                content.Seek(0, SeekOrigin.Begin);
                if (ReceiptCCI is not null)
                {
                    // The rewound stream is copied whole so content holds the full original text;
                    // it is decoded as UTF-8 whatever encoding the XML declares.
                    using (var memoryStream = new MemoryStream())
                    {
                        content.CopyTo(memoryStream);

                        return new Invoice(ReceiptCCI, Encoding.UTF8.GetString(memoryStream.ToArray()));


                    }
                }
            }

            // Reached when the CII attempt did not produce an invoice.
            EInvoiceXSDChecker.UBLType ublType = EInvoiceXSDChecker.DetermineUBLType(content);
            content.Seek(0, SeekOrigin.Begin);

            if (ublType != EInvoiceXSDChecker.UBLType.UNKNOWN && EInvoiceXSDChecker.ValidateXML(content, ublType))
            {
                content.Seek(0, SeekOrigin.Begin);
                ubl.InvoiceType? ReceiptUBL = receiptSerializer.DeserializeXmlToUBLInvoice<InvoiceType>(content);
                content.Seek(0, SeekOrigin.Begin);
                if (ReceiptUBL is not null)
                {
                    using (var memoryStream = new MemoryStream())
                    {
                        content.CopyTo(memoryStream);

                        return new Invoice(ReceiptUBL, Encoding.UTF8.GetString(memoryStream.ToArray()));


                    }
                }
            }

            // Neither a valid CII nor a valid UBL invoice was found.
            return null;
        }

    }



    /// <summary>
    /// One invoice line in a format-neutral shape, filled from either a CII trade line item or a
    /// UBL invoice line.
    /// </summary>
    public class Item
    {

        public string? LineID { get; set; }

        public string? GlobalID { get; set; }

        public string? BuyerAssignedID { get; set; }

        public string? SellerAssignedID { get; set; }

        public string? ProductName { get; set; }

        public string? Description { get; set; }

        /// <summary>
        /// Only the CII path sets this, from the product characteristic value.
        /// </summary>
        public string? Value { get; set; }

        public decimal? ChargeAmount { get; set; }

        public decimal? NetPrice { get; set; }

        public decimal? Quantity { get; set; }

        public string? TaxTypeCode { get; set; }

        public string? TaxCategoryCode { get; set; }

        public decimal? TaxRatePercent { get; set; }

        public decimal? TotalAmount { get; set; }

        public Item(cii.Invoice.IncludedSupplyChainTradeLineItem item)
        {
            this.InitializeBasic(item);
        }

        /// <summary>
        /// In UBL the line's own ID goes into GlobalID, while LineID comes from the first order
        /// line reference, if any.
        /// </summary>
        public Item(ubl.InvoiceLineType item)
        {
            if (item != null)
            {
                this.GlobalID = item.ID?.Value;
                if (item.OrderLineReference != null && item.OrderLineReference.Length > 0)
                {
                    this.LineID = item.OrderLineReference[0].LineID?.Value;
                }
                if (item.Item != null)
                {
                    this.SellerAssignedID = item.Item.SellersItemIdentification?.ID?.Value;
                    this.BuyerAssignedID = item.Item.BuyersItemIdentification?.ID?.Value;
                    this.ProductName = item.Item.Name?.Value;
                    // Descriptions are joined with "\n" and then trimmed; two notes "A" and "B"
                    // give "A\nB". Appending to a null Description works because C# concatenation
                    // treats null as empty.
                    if (item.Item.Description != null)
                    {
                        foreach (DescriptionType desc in item.Item.Description)
                        {
                            this.Description += desc.Value + "\n";
                        }
                        this.Description = this.Description.Trim();
                    }
                }
                // NetPrice holds the line extension amount, so it is the line net total rather
                // than a unit price.
                this.NetPrice = item.LineExtensionAmount?.Value;
                this.Quantity = item.InvoicedQuantity?.Value;
                // TotalAmount starts at the net amount and gets the tax of the single subtotal
                // added, so 100 net plus 19 tax gives 119. A missing tax amount makes the lifted
                // sum null.
                this.TotalAmount = this.NetPrice;
                // Only one tax total with at most one subtotal is supported, and anything more
                // throws ArgumentException.
                if (item.TaxTotal != null && item.TaxTotal.Length > 0)
                {
                    if (item.TaxTotal.Length == 1)
                    {
                        TaxTotalType taxTotal = item.TaxTotal[0];
                        if (taxTotal.TaxSubtotal != null && taxTotal.TaxSubtotal.Length > 0)
                        {
                            this.TaxTypeCode = taxTotal.TaxSubtotal[0].TaxCategory?.TaxScheme?.TaxTypeCode?.Value;
                            this.TaxRatePercent = taxTotal.TaxSubtotal[0].TaxCategory?.Percent?.Value;
                            this.TotalAmount = this.TotalAmount + taxTotal.TaxSubtotal[0].TaxAmount?.Value;
                            this.TaxCategoryCode = taxTotal.TaxSubtotal[0].TaxCategory?.ID?.Value;
                        }
                        // This check runs after the first subtotal is copied, but the exception
                        // discards the whole Item anyway.
                        if (taxTotal.TaxSubtotal != null && taxTotal.TaxSubtotal.Length > 1)
                        {
                            throw new ArgumentException("einvoice: more than one sub taxinformation is not implemented");

                        }
                    }
                    else
                    {
                        throw new ArgumentException("einvoice: more than one taxinformation is not implemented");

                    }
                }
            }


        }

        /// <summary>
        /// Expects the line document, the trade product, the net price, the billed quantity and the
        /// line monetary summation to be present, because they are dereferenced without null
        /// checks.
        /// </summary>
        private void InitializeBasic(cii.Invoice.IncludedSupplyChainTradeLineItem item)
        {
            if (item != null)
            {
                this.LineID = item.AssociatedDocumentLineDocument.LineID;
                // SellerAssignedID is copied only inside this branch, so it stays null when the
                // product has no GlobalID.
                if (item.SpecifiedTradeProduct.GlobalID != null)
                {
                    this.GlobalID = mdCommonTypes.MakeText(item.SpecifiedTradeProduct.GlobalID.Text);
                    this.SellerAssignedID = item.SpecifiedTradeProduct.SellerAssignedID;
                }
                this.ProductName = item.SpecifiedTradeProduct.Name;
                if (item.SpecifiedTradeProduct.ApplicableProductCharacteristic != null)
                {
                    this.Description = item.SpecifiedTradeProduct.ApplicableProductCharacteristic.Description;
                    this.Value = item.SpecifiedTradeProduct.ApplicableProductCharacteristic.Value;
                }
                if (item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice != null)
                {
                    this.ChargeAmount = (decimal)item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.ChargeAmount;
                }
                // Invariant culture makes "12.50" parse as 12.5 on every machine locale, and
                // non-numeric text throws FormatException.
                this.NetPrice = decimal.Parse(item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice.ChargeAmount, CultureInfo.InvariantCulture.NumberFormat);
                this.Quantity = decimal.Parse(item.SpecifiedLineTradeDelivery.BilledQuantity.Text, CultureInfo.InvariantCulture.NumberFormat);
                if (item.SpecifiedLineTradeSettlement.ApplicableTradeTax != null)
                {
                    this.TaxTypeCode = item.SpecifiedLineTradeSettlement.ApplicableTradeTax.TypeCode;
                    this.TaxCategoryCode = item.SpecifiedLineTradeSettlement.ApplicableTradeTax.CategoryCode;
                    this.TaxRatePercent = (decimal)item.SpecifiedLineTradeSettlement.ApplicableTradeTax.RateApplicablePercent;
                }
                // The CII total is taken as given from the line summation; unlike the UBL path it
                // is not computed from net plus tax.
                this.TotalAmount = decimal.Parse(item.SpecifiedLineTradeSettlement.SpecifiedTradeSettlementLineMonetarySummation.LineTotalAmount, CultureInfo.InvariantCulture.NumberFormat);
            }
        }
    }

    /// <summary>
    /// Bank account details for one way of paying the invoice.
    /// </summary>
    public class Payment
    {

        public string? Iban { get; set; }

        public string? Bic { get; set; }

        public string? AccountName { get; set; }

        public Payment(cii.AccountInfo accountInfo)
        {
            this.Iban = accountInfo.Iban;
            this.Bic = accountInfo.Bic;
            this.AccountName = accountInfo.AccountName;
        }

        /// <summary>
        /// Fields are filled only when the channel code, upper-cased, equals "IBAN" (so "iban" also
        /// matches) and a payee account exists; otherwise all three stay null.
        /// </summary>
        public Payment(ubl.PaymentMeansType paymentInfo)
        {
            if (mdCommonTypes.MakeText(paymentInfo.PaymentChannelCode?.Value).ToUpper() == "IBAN" && paymentInfo.PayeeFinancialAccount != null)
            {
                this.AccountName = paymentInfo.PayeeFinancialAccount.Name?.Value;
                this.Iban = paymentInfo.PayeeFinancialAccount.ID?.Value;
                // The BIC is read from the branch's financial institution ID.
                this.Bic = paymentInfo.PayeeFinancialAccount.FinancialInstitutionBranch?.FinancialInstitution?.ID?.Value;
            }
        }
    }

    /// <summary>
    /// One payment terms entry, with a due date, early-payment discount and late-payment penalty.
    /// The CII constructor fills only description, due date, mandate and discount percent and
    /// period.
    /// </summary>
    public class PaymentTerm
    {

        public string Description { get; set; }

        public DateTime? DueDate { get; set; }

        public DateTime? DiscountBasisDate { get; set; }

        public decimal? DiscountPeriod { get; set; }

        public string DiscountPeriodUnit { get; set; }

        public decimal? DiscountPercent { get; set; }

        public decimal? DiscountAmount { get; set; }

        public double? DiscountBasisAmount { get; set; }

        public DateTime? PenaltyBasisDate { get; set; }

        public decimal? PenaltyPeriod { get; set; }

        public string PenaltyPeriodUnit { get; set; }

        public decimal? PenaltyPercent { get; set; }

        public decimal? PenaltyAmount { get; set; }

        public double? PenaltyBasisAmount { get; set; }

        public int? PartialPaymentAmount { get; set; }

        public string MandateID { get; set; }
        /// <summary>
        /// The CII constructor requires term to be non-null, since its properties are read
        /// directly.
        /// </summary>
        public PaymentTerm(cii.Invoice.SpecifiedTradePaymentTerms term)
        {
            if (term.Description != null)
            {
                this.Description = term.Description;
            }

            // An absent or empty due date leaves DueDate null, and other text must match yyyyMMdd
            // exactly or ParseExact throws.
            if (term.DueDate != null && !String.IsNullOrEmpty(term.DueDate.Text))
            {
                DueDate = DateTime.ParseExact(term.DueDate.Text, "yyyyMMdd", CultureInfo.InvariantCulture);
            }
            if (term.DirectDebitMandateID != null)
            {
                MandateID = term.DirectDebitMandateID;
            }

            if (term.ApplicableTradePaymentDiscountTerms != null)
            {

                // The discount percent is taken from the calculation percent and can be null.
                this.DiscountPercent = ((decimal?)term.ApplicableTradePaymentDiscountTerms?.CalculationPercent);
                if (term.ApplicableTradePaymentDiscountTerms.BasisPeriodMeasure != null)
                {
                    // The period length and its unit code come from the same measure, so both are
                    // set or neither is.
                    this.DiscountPeriod = (decimal)term.ApplicableTradePaymentDiscountTerms.BasisPeriodMeasure.Text;
                    this.DiscountPeriodUnit = term.ApplicableTradePaymentDiscountTerms.BasisPeriodMeasure.UnitCode;
                }
            }
        }
        /// <summary>
        /// UBL notes are concatenated with no separator, unlike Item descriptions, so "A" and "B"
        /// give "AB".
        /// </summary>
        public PaymentTerm(ubl.PaymentTermsType term)
        {
            if (term.Note != null)
            {
                foreach (NoteType note in term.Note)
                {
                    this.Description += note.Value;
                }
            }
            this.DueDate = term.PaymentDueDate?.Value;
            // The UBL settlement period fills the discount fields and the penalty period fills the
            // penalty fields, both as a start date plus a duration with unit.
            this.DiscountBasisDate = term.SettlementPeriod?.StartDate?.Value;
            this.DiscountPeriod = term.SettlementPeriod?.DurationMeasure?.Value;
            this.DiscountPeriodUnit = term.SettlementPeriod?.DurationMeasure?.unitCode;
            this.DiscountPercent = term.SettlementDiscountPercent?.Value;
            this.DiscountAmount = term.SettlementDiscountAmount?.Value;
            this.PenaltyBasisDate = term.PenaltyPeriod?.StartDate?.Value;
            this.PenaltyPeriod = term.PenaltyPeriod?.DurationMeasure?.Value;
            this.PenaltyPeriodUnit = term.PenaltyPeriod?.DurationMeasure?.unitCode;
            this.PenaltyPercent = term.PenaltySurchargePercent?.Value;
            this.PenaltyAmount = term.PenaltyAmount?.Value;


        }

    }

    /// <summary>
    /// Document-level monetary totals and the currency they are expressed in.
    /// </summary>
    [Serializable]
    public class ReceiptTotal
    {

        public decimal? LineTotalAmount { get; set; }

        public decimal? ChargeTotalAmount { get; set; }

        public decimal? AllowanceTotalAmount { get; set; }

        public decimal? PrepaiedAmount { get; set; }

        public decimal? TaxBasisTotalAmount { get; set; }

        public decimal? TaxTotalAmount { get; set; }

        public decimal? GrandTotalAmount { get; set; }

        public decimal? RoundingTotalAmount { get; set; }

        public decimal? DuePayableAmount { get; set; }

        public string Currency { get; set; }

        public ReceiptTotal(cii.Invoice.ApplicableHeaderTradeSettlement receipt)
        {
            this.InitializeBasic(receipt);

        }
        /// <summary>
        /// Needs a non-null receipt, and PayableAmount must exist because its currencyID is read
        /// without a null check.
        /// </summary>
        public ReceiptTotal(ubl.MonetaryTotalType receipt)
        {

            this.LineTotalAmount = receipt.LineExtensionAmount?.Value;
            this.ChargeTotalAmount = receipt.ChargeTotalAmount?.Value;
            this.AllowanceTotalAmount = receipt.AllowanceTotalAmount?.Value;
            this.TaxBasisTotalAmount = receipt.TaxExclusiveAmount?.Value;
            // Tax is derived as the tax-inclusive minus the tax-exclusive amount, so 119 minus 100
            // gives 19; if either amount is missing the result is null.
            this.TaxTotalAmount = receipt.TaxInclusiveAmount?.Value - receipt.TaxExclusiveAmount?.Value;

            // The grand total is the tax-inclusive amount, and the due amount is the payable
            // amount.
            this.GrandTotalAmount = receipt.TaxInclusiveAmount?.Value;
            this.Currency = receipt.PayableAmount.currencyID;
            this.DuePayableAmount = receipt.PayableAmount?.Value;

            this.RoundingTotalAmount = receipt.PayableRoundingAmount?.Value;
            this.PrepaiedAmount = receipt.PrepaidAmount?.Value;

        }

        /// <summary>
        /// A null settlement leaves every total null, and otherwise the monetary summation and its
        /// tax total must be present.
        /// </summary>
        private void InitializeBasic(cii.Invoice.ApplicableHeaderTradeSettlement receipt)
        {
            if (receipt is not null)
            {
                SpecifiedTradeSettlementHeaderMonetarySummation headerMonetarySummation = receipt.SpecifiedTradeSettlementHeaderMonetarySummation;
                this.LineTotalAmount = (decimal)headerMonetarySummation.LineTotalAmount;
                this.ChargeTotalAmount = (decimal)headerMonetarySummation.ChargeTotalAmount;
                this.AllowanceTotalAmount = (decimal)headerMonetarySummation.AllowanceTotalAmount;
                this.TaxBasisTotalAmount = (decimal)headerMonetarySummation.TaxBasisTotalAmount;
                this.TaxTotalAmount = headerMonetarySummation.TaxTotalAmount.Text;
                // The currency for the whole receipt is taken from the tax total amount's currency
                // attribute.
                this.Currency = headerMonetarySummation.TaxTotalAmount.CurrencyID;
                this.GrandTotalAmount = (decimal)headerMonetarySummation.GrandTotalAmount;
                // RoundingTotalAmount and PrepaiedAmount are filled only by the UBL constructor
                // and stay null here.
                this.DuePayableAmount = (decimal)headerMonetarySummation.DuePayableAmount;
            }
        }
    }


    /// <summary>
    /// The selling party's identifiers, address, contact and tax registration.
    /// </summary>
    [Serializable]
    public class Seller
    {

        public string ID { get; set; }

        /// <summary>
        /// Defaults to 0 rather than null when no global ID is present.
        /// </summary>
        public double GlobalID { get; set; }

        public string Name { get; set; }

        public string CompleteNumber { get; set; }

        public string LineOne { get; set; }

        public string PostCode { get; set; }

        public string CityName { get; set; }

        public string CountryID { get; set; }

        public string TaxID { get; set; }

        public string ContactName { get; set; }

        public string TelephoneNumber { get; set; }

        public string MobilePhoneNumber { get; set; }

        public string EMail { get; set; }

        public string Fax { get; set; }

        public Seller(cii.Invoice.SellerTradeParty seller)
        {
            this.InitializeBasic(seller);
        }

        /// <summary>
        /// UBL seller mapping, where the ID comes from the customer-assigned account ID and the
        /// name from the first party name.
        /// </summary>
        public Seller(ubl.SupplierPartyType seller)
        {
            if (seller != null)
            {
                if (seller.CustomerAssignedAccountID != null)
                {
                    this.ID = seller.CustomerAssignedAccountID.Value;
                }

                if (seller.Party != null)
                {
                    if (seller.Party.PartyName != null && seller.Party.PartyName.Length > 0)
                    {
                        this.Name = seller.Party.PartyName[0].Name.Value;
                    }
                    if (seller.Party.PostalAddress != null)
                    {
                        this.LineOne = seller.Party.PostalAddress.StreetName?.Value;
                        // A building number is appended after a space, so street "Main" and number
                        // "12" give "Main 12"; an empty number leaves the street alone.
                        if (mdCommonTools.IsNotEmpty(seller.Party.PostalAddress.BuildingNumber?.Value))
                        {
                            this.LineOne = this.LineOne + " " + seller.Party.PostalAddress.BuildingNumber?.Value;

                        }

                        this.PostCode = seller.Party.PostalAddress.PostalZone?.Value;
                        this.CityName = seller.Party.PostalAddress.CityName?.Value;
                        this.CountryID = seller.Party.PostalAddress.Country?.IdentificationCode?.Value;

                    }
                    if (seller.Party.Contact != null)
                    {
                        this.ContactName = seller.Party.Contact.Name?.Value;
                        this.EMail = seller.Party.Contact.ElectronicMail?.Value;
                        this.TelephoneNumber = seller.Party.Contact.Telephone?.Value;
                        this.Fax = seller.Party.Contact.Telefax?.Value;
                    }
                    // Only the first tax scheme's company ID is used.
                    if (seller.Party.PartyTaxScheme != null && seller.Party.PartyTaxScheme.Length > 0)
                    {
                        this.TaxID = seller.Party.PartyTaxScheme[0].CompanyID?.Value;
                    }
                }
            }
        }
        /// <summary>
        /// The CII mapping fills CompleteNumber rather than TelephoneNumber, while Fax, ContactName
        /// and MobilePhoneNumber stay null.
        /// </summary>
        private void InitializeBasic(cii.Invoice.SellerTradeParty seller)
        {
            if (seller is not null)
            {
                if (seller.ID != null)
                {
                    this.ID = mdCommonTypes.MakeText(seller.ID);
                }
                if (seller.GlobalID is not null)
                {
                    this.GlobalID = seller.GlobalID.Text;
                }

                this.Name = seller.Name;

                if (seller.DefinedTradeContact != null)
                {
                    // Inside a trade contact, the telephone and email objects must both be
                    // present, because they are dereferenced directly.
                    this.CompleteNumber = seller.DefinedTradeContact.TelephoneUniversalCommunication.CompleteNumber;
                    this.EMail = seller.DefinedTradeContact.EmailURIUniversalCommunication.URIID;

                }
                if (seller.PostalTradeAddress != null)
                {
                    this.LineOne = seller.PostalTradeAddress.LineOne;
                    this.PostCode = seller.PostalTradeAddress.PostcodeCode;
                    this.CityName = seller.PostalTradeAddress.CityName;
                    this.CountryID = seller.PostalTradeAddress.CountryID;
                }


                // Expects a tax registration with an ID, since it is read without null checks.
                this.TaxID = seller.SpecifiedTaxRegistration.ID.Text;
            }

        }
    }

    /// <summary>
    /// Where goods were delivered: a location ID, a recipient name and an address.
    /// </summary>
    public class Shipping
    {
        public DateTime? Delivery { get; set; }


        public string ID { get; set; }

        public string Name { get; set; }

        public string LineOne { get; set; }

        public string LineTwo { get; set; }

        public string PostCode { get; set; }

        public string CityName { get; set; }

        public string CountryID { get; set; }

        /// <summary>
        /// The UBL delivery address is preferred, and only when it is missing are the delivery
        /// location's address and ID used, so ID is set only on that fallback path.
        /// </summary>
        public Shipping(ubl.DeliveryType delivery)
        {
            if (delivery != null)
            {
                Delivery = delivery.ActualDeliveryDate?.Value;
                ubl.AddressType address = null;
                if (delivery.DeliveryAddress != null)
                {
                    address = delivery.DeliveryAddress;
                }

                if (address == null)
                {
                    if (delivery.DeliveryLocation?.Address != null)
                    {
                        this.ID = delivery.DeliveryLocation.ID?.Value;
                        address = delivery.DeliveryLocation.Address;
                    }

                }


                if (address != null)
                {
                    this.LineOne = address.StreetName?.Value;
                    if (mdCommonTools.IsNotEmpty(address.BuildingNumber?.Value))
                    {
                        this.LineOne = this.LineOne + " " + address.BuildingNumber?.Value;

                    }

                    this.PostCode = address.PostalZone?.Value;
                    this.CityName = address.CityName?.Value;
                    this.CountryID = address.Country?.IdentificationCode?.Value;

                }

                // The recipient name comes from the delivery party's contact, not from a party
                // name.
                if (delivery.DeliveryParty?.Contact != null)
                {
                    this.Name = delivery.DeliveryParty?.Contact.Name?.Value;
                }

            }


        }

        /// <summary>
        /// Called only with a non-null ship-to party; CountryID and Delivery are not set from CII.
        /// </summary>
        public Shipping(cii.Invoice.ShipToTradeParty shipping)
        {

            this.ID = mdCommonTypes.MakeText(shipping.GlobalID?.Text);
            this.Name = shipping.Name;
            this.LineOne = shipping.PostalTradeAddress?.LineOne;
            this.LineTwo = shipping.PostalTradeAddress?.LineTwo;
            this.CityName = shipping.PostalTradeAddress?.CityName;
            this.PostCode = shipping.PostalTradeAddress?.PostcodeCode;
        }
    }


    /// <summary>
    /// The invoicee party, filled only from CII; Delivery, ID and CountryID are never set by its
    /// constructor.
    /// </summary>
    public class TradeParty
    {
        public DateTime? Delivery { get; set; }

        public string ID { get; set; }

        public string Name { get; set; }

        public string LineOne { get; set; }

        public string LineTwo { get; set; }

        public string PostCode { get; set; }

        public string CityName { get; set; }

        public string CountryID { get; set; }

        /// <summary>
        /// Expects a non-null party, and address fields become null when it has no postal address.
        /// </summary>
        public TradeParty(cii.Invoice.InvoiceeTradeParty tradeParty)
        {

            this.Name = tradeParty.Name;
            this.LineOne = tradeParty.PostalTradeAddress?.LineOne;
            this.LineTwo = tradeParty.PostalTradeAddress?.LineTwo;
            this.CityName = tradeParty.PostalTradeAddress?.CityName;
            this.PostCode = tradeParty.PostalTradeAddress?.PostcodeCode;
        }
    }


}
