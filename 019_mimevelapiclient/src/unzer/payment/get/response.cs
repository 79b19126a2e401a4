/*
 * Full payment record: its state, decimal amounts, currency, order and invoice ids, resources, and
 * a list of transactions. Each transaction carries a date, type, status, URL and amount.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.payment.get
{
    public class Response
    {
        #region Properties

        public string id { get; set; }
        public PaymentState state { get; set; }
        public PaymentAmount amount { get; set; }
        public string currency { get; set; }
        public string oderId { get; set; }
        public string invoiceId { get; set; }
        public ResourcesModel resources { get; set; }
        public PaymentTransaction[] transactions { get; set; }
        #endregion
    }

    /// <summary>
    /// One transaction of a payment, e.g. type "charge" with status "success"; url points to it.
    /// </summary>
    public class PaymentTransaction
    {
        public string date { get; set; }
        public string type { get; set; }
        public string status { get; set; }
        public string url { get; set; }
        /// <summary>
        /// A string, while the payment's own amounts are decimals in PaymentAmount.
        /// </summary>
        public string amount { get; set; }
    }
}
