/*
 * Flattens one line item from a deserialized cross-industry invoice into a plain object of strings
 * and numbers. The constructor hands the item to InitializeBasic. If the item is null, every
 * property keeps its default. Optional groups (global ID, product characteristic, gross price,
 * line tax) are copied only when present. Otherwise their properties stay null, or 0 for the two
 * double fields.
 */
using System;

namespace mimevel.einvoice.cii
{
    [Serializable]
    public class Items
    {
        public string LineID { get; set; }
        public double GlobalID { get; set; }
        public string SellerAssignedID { get; set; }
        public string ProductName { get; set; }
        public string Description { get; set; }

        public string Value { get; set; }
        public double ChargeAmount { get; set; }
        public string NetPrice { get; set; }
        public string BilledQuantity { get; set; }
        public string TaxTypeCode { get; set; }
        public string TaxCategoryCode { get; set; }
        /// <summary>
        /// Stays null when the line carries no ApplicableTradeTax, so callers can tell "no rate
        /// given" apart from a 0 % rate.
        /// </summary>
        public decimal? TaxRatePercent { get; set; }
        public string LineTotalAmount { get; set; }



        public Items(Invoice.IncludedSupplyChainTradeLineItem item)
        {
            InitializeBasic(item);
        }

        private void InitializeBasic(Invoice.IncludedSupplyChainTradeLineItem item)
        {
            if (item != null)
            {

                LineID = item.AssociatedDocumentLineDocument.LineID;
                // SellerAssignedID is copied only inside this check. A product that has a
                // seller-assigned ID but no GlobalID leaves SellerAssignedID null.
                if (item.SpecifiedTradeProduct.GlobalID != null)
                {
                    GlobalID = item.SpecifiedTradeProduct.GlobalID.Text;
                    SellerAssignedID = item.SpecifiedTradeProduct.SellerAssignedID;
                }

                ProductName = item.SpecifiedTradeProduct.Name;

                if (item.SpecifiedTradeProduct.ApplicableProductCharacteristic != null)
                {
                    Description = item.SpecifiedTradeProduct.ApplicableProductCharacteristic.Description;
                    Value = item.SpecifiedTradeProduct.ApplicableProductCharacteristic.Value;
                }

                // Without a gross price, ChargeAmount keeps its default of 0 rather than null.
                if (item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice != null)
                {
                    ChargeAmount = item.SpecifiedLineTradeAgreement.GrossPriceProductTradePrice.ChargeAmount;
                }

                // Net price, billed quantity and the line summation are read without null checks.
                // A line must carry all three, or a NullReferenceException is thrown.
                NetPrice = item.SpecifiedLineTradeAgreement.NetPriceProductTradePrice.ChargeAmount;
                BilledQuantity = item.SpecifiedLineTradeDelivery.BilledQuantity.Text;

                if (item.SpecifiedLineTradeSettlement.ApplicableTradeTax != null)
                {
                    TaxTypeCode = item.SpecifiedLineTradeSettlement.ApplicableTradeTax.TypeCode;
                    TaxCategoryCode = item.SpecifiedLineTradeSettlement.ApplicableTradeTax.CategoryCode;
                    TaxRatePercent = item.SpecifiedLineTradeSettlement.ApplicableTradeTax.RateApplicablePercent;
                }

                LineTotalAmount = item.SpecifiedLineTradeSettlement.SpecifiedTradeSettlementLineMonetarySummation.LineTotalAmount;
            }
        }
    }
}
