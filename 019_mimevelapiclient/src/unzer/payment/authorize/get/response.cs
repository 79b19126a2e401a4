/*
 * Result of reading an authorization. It holds outcome flags that may each be null, a redirect
 * URL, a message, and the amount and currency as strings. It also carries resources, a payment
 * reference and processing ids. Charge get and post responses inherit this type unchanged.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.payment.authorize.get
{
    public class Response
    {
        #region Properties

        public string id { get; set; }
        public bool? isSuccess { get; set; }
        public bool? isPending { get; set; }
        public bool? isError { get; set; }
        public bool? card3ds { get; set; }
        public string redirectUrl { get; set; }
        public MessageModel message { get; set; }
        public string amount { get; set; }
        public string currency { get; set; }
        public string returnUrl { get; set; }
        public string date { get; set; }
        public ResourcesModel resources { get; set; }
        public string paymentReference { get; set; }
        public ProcessingModel processing { get; set; }
        #endregion
    }
}
