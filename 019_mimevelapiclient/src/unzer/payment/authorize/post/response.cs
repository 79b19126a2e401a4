/*
 * Result of an authorization request, with the same fields as the get response except isError,
 * which is absent here. Code that reads isError therefore needs the get type. amount is a string
 * here although the request sends it as a decimal.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.payment.authorize.post
{
    public class Response
    {
        #region Properties

        public string id { get; set; }
        public bool? isSuccess { get; set; }
        public bool? isPending { get; set; }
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
