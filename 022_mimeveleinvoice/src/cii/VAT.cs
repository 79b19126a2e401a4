/*
 * Maps a tax breakdown from either of two invoice models onto one set of properties. The
 * cross-industry ApplicableTradeTax goes through InitializeBasic. The UBL TaxSubtotalType is
 * handled inline in its own constructor. Only the cross-industry path fills LineTotalBasisAmount
 * and AllowanceChargeBasisAmount. A null argument to either constructor leaves every property
 * null.
 */
using System;
using System.Globalization;

namespace mimevel.einvoice.cii
{
    public class VAT
    {
        public string TypeCode { get; set; }
        public string CategoryCode { get; set; }
        public decimal? BasisAmount { get; set; }
        public decimal? LineTotalBasisAmount { get; set; }
        public decimal? AllowanceChargeBasisAmount { get; set; }
        public decimal? RatePercent { get; set; }
        public string CalculatedAmount { get; set; }

        public VAT(Invoice.ApplicableTradeTax vat)
        {
            InitializeBasic(vat);
        }

        /// <summary>
        /// One UBL tax subtotal; the type code is read from the tax scheme as for an invoice line.
        /// </summary>
        public VAT(ubl.TaxSubtotalType vat)
        {
            if (vat != null)
            {
                // Every UBL access is null-conditional, so a missing TaxAmount or TaxCategory
                // yields null instead of throwing. The invariant culture keeps "." as the decimal
                // separator whatever the thread culture, e.g. 19.5 becomes "19.5".
                CalculatedAmount = vat.TaxAmount?.Value.ToString(CultureInfo.InvariantCulture);
                TypeCode = vat.TaxCategory?.TaxScheme?.TaxTypeCode?.Value;
                BasisAmount = vat.TaxableAmount?.Value;
                CategoryCode = vat.TaxCategory?.ID?.Value;
                RatePercent = vat.TaxCategory?.Percent?.Value;
            }
        }

        private void InitializeBasic(Invoice.ApplicableTradeTax vat)
        {
            if (vat != null)
            {
                // CalculatedAmount is taken as the string the cross-industry model already holds,
                // with no formatting step.
                CalculatedAmount = vat.CalculatedAmount;
                TypeCode = vat.TypeCode;
                BasisAmount = vat.BasisAmount;
                LineTotalBasisAmount = vat.LineTotalBasisAmount;
                AllowanceChargeBasisAmount = vat.AllowanceChargeBasisAmount;
                CategoryCode = vat.CategoryCode;
                RatePercent = vat.RateApplicablePercent;
            }
        }
    }
}
