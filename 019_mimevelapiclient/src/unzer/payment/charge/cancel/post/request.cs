/*
 * Cancel body in which every amount, including the gross, net and VAT parts, is a string rather
 * than a decimal, so number formatting is left to the caller.
 */
namespace mimevel.apiclient.unzer.payment.charge.cancel.post
{
    public class Request
    {
        #region Properties

        public string amount { get; set; }
        public string paymentReference { get; set; }
        public string reasonCode { get; set; }
        public string amountGross { get; set; }
        public string amountNet { get; set; }
        public string amountVat { get; set; }
        #endregion
    }
}
