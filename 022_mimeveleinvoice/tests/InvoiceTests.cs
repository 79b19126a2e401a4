/*
 * Reads one invoice in each supported XML syntax and checks that the same Invoice properties come
 * out of both. A third test checks that an invalid document is rejected. Invoice.Create takes the
 * document text and fills either CrossIndustryInvoice or UBLInvoice. The fixtures are read from a
 * data folder in the test output directory.
 */
using System;
using System.IO;
using mimevel.einvoice;
using Xunit;

namespace mimevel.einvoice.Tests
{
    public class InvoiceTests
    {
        /// <summary>
        /// Paths are resolved against the base directory of the test run, so the data files must be
        /// copied into the build output.
        /// </summary>
        private static string Data(string name) => File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name));

        [Fact]
        public void ReadsZugferdInvoice()
        {
            // The sample is a CII document, so the CII object must be set.
            Invoice invoice = Invoice.Create(Data("zugferd.xml"));

            Assert.NotNull(invoice.CrossIndustryInvoice);
            Assert.Equal("RE-2024-001", invoice.ReceiptNumber);
            Assert.Equal(DateOnly.FromDateTime(new DateTime(2024, 1, 31)), invoice.IssueDate);
            Assert.Equal("Muster GmbH", invoice.Seller.Name);
            Assert.Equal("DE123456789", invoice.Seller.TaxID);
            Assert.Equal("Kunde AG", invoice.Buyer.Name);
            Assert.Equal("EUR", invoice.Details.Currency);
            // The single item totals 100.00, and 19% VAT on it adds 19.00, giving the 119.00 due.
            Assert.Equal(119.00m, invoice.Details.DuePayableAmount);
            // Payments is expected to hold exactly one entry. Assert.Single fails on zero or on
            // several.
            Assert.Equal("DE02120300000000202051", Assert.Single(invoice.Payments).Iban);
            Item item = Assert.Single(invoice.Items);
            Assert.Equal(2m, item.Quantity);
            Assert.Equal(100.00m, item.TotalAmount);
            Assert.Equal(19m, Assert.Single(invoice.Vats).RatePercent);
        }

        [Fact]
        public void ReadsXRechnungInvoice()
        {
            Invoice invoice = Invoice.Create(Data("xrechnung.xml"));

            // UBL input is held in UBLInvoice, the class tree rooted at InvoiceType.
            Assert.NotNull(invoice.UBLInvoice);
            Assert.Equal("XR-2024-7", invoice.ReceiptNumber);
            Assert.Equal(DateOnly.FromDateTime(new DateTime(2024, 3, 15)), invoice.IssueDate);
            Assert.Equal("Lieferant KG", invoice.Seller.Name);
            Assert.Equal("Lindenweg 5", invoice.Seller.LineOne);
            Assert.Equal("DE987654321", invoice.Seller.TaxID);
            Assert.Equal("Stadt Musterhausen", invoice.Buyer.Name);
            // 38.00 is 19% of the 200.00 basis checked below.
            Assert.Equal(38.00m, invoice.Details.TaxTotalAmount);
            Assert.Equal("EUR", invoice.Details.Currency);
            Payment payment = Assert.Single(invoice.Payments);
            Assert.Equal("DE75512108001245126199", payment.Iban);
            Assert.Equal("SOGEDEFFXXX", payment.Bic);
            // Unlike IssueDate, a term's DueDate is compared as a DateTime.
            Assert.Equal(new DateTime(2024, 4, 14), Assert.Single(invoice.PaymentTerms).DueDate);
            Assert.Equal(4m, Assert.Single(invoice.Items).Quantity);
            var vat = Assert.Single(invoice.Vats);
            Assert.Equal(200.00m, vat.BasisAmount);
            // "S" is the VAT category code read from the UBL tax category.
            Assert.Equal("S", vat.CategoryCode);
        }

        [Fact]
        public void RejectsInvoiceThatBreaksItsSchema()
        {
            // A CII invoice without the document type code is not valid for its profile.
            string broken = Data("zugferd.xml").Replace("<ram:TypeCode>380</ram:TypeCode>", "");

            // Create returns null for a document that breaks its schema rather than throwing.
            Assert.Null(Invoice.Create(broken));
        }
    }
}
