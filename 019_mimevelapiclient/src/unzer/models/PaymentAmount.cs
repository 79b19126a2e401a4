/*
 * Payment amounts held as decimals (total, charged, canceled, remaining), unlike the string
 * amounts in transaction responses.
 */
namespace mimevel.apiclient.unzer.models
{
    public class PaymentAmount
    {
        #region Properties


        public decimal total { get; set; }
        public decimal charged { get; set; }
        public decimal canceled { get; set; }
        public decimal remaining { get; set; }
        #endregion
    }
}
