/*
 * Copies the header monetary totals of an invoice's trade settlement into nullable properties. A
 * null settlement leaves every property null.
 */
using System;

namespace mimevel.einvoice.cii
{
    [Serializable]
    public class ReceiptTotal
    {
        public decimal? LineTotalAmount { get; set; }
        public decimal? ChargeTotalAmount { get; set; }
        public decimal? AllowanceTotalAmount { get; set; }
        public decimal? TaxBasisTotalAmount { get; set; }
        public decimal? TaxTotalAmount { get; set; }
        public string TaxTotalCurrencyID { get; set; }
        public decimal? GrandTotalAmount { get; set; }
        public decimal? DuePayableAmount { get; set; }



        public ReceiptTotal(Invoice.ApplicableHeaderTradeSettlement receipt)
        {
            InitializeBasic(receipt);
        }

        private void InitializeBasic(Invoice.ApplicableHeaderTradeSettlement receipt)
        {
            if (receipt != null)
            {
                // The summation block is dereferenced without a check. A non-null settlement must
                // contain it.
                Invoice.SpecifiedTradeSettlementHeaderMonetarySummation mS = receipt.SpecifiedTradeSettlementHeaderMonetarySummation;

                LineTotalAmount = mS.LineTotalAmount;
                ChargeTotalAmount = mS.ChargeTotalAmount;
                AllowanceTotalAmount = mS.AllowanceTotalAmount;
                TaxBasisTotalAmount = mS.TaxBasisTotalAmount;
                // The tax total arrives as an amount plus currency, so it is split into two
                // properties. TaxTotalAmount must therefore be present.
                TaxTotalAmount = mS.TaxTotalAmount.Text;
                TaxTotalCurrencyID = mS.TaxTotalAmount.CurrencyID;
                GrandTotalAmount = mS.GrandTotalAmount;
                DuePayableAmount = mS.DuePayableAmount;
            }
        }

    }
}
