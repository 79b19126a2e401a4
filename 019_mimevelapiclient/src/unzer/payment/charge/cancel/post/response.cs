/*
 * Cancel result: nullable outcome flags, a message, and the amount and currency as strings, plus
 * resources, a payment reference and processing ids. Unlike the authorize responses it has no
 * redirect or return URL. The authorize cancel responses inherit it.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.payment.charge.cancel.post
{
    public class Response
    {
        #region Properties

        public string id { get; set; }
        public bool? isSuccess { get; set; }
        public bool? isPending { get; set; }
        public bool? isError { get; set; }
        public bool? card3ds { get; set; }
        public MessageModel message { get; set; }
        public string amount { get; set; }
        public string currency { get; set; }
        public string date { get; set; }
        public ResourcesModel resources { get; set; }
        public string paymentReference { get; set; }
        public ProcessingModel processing { get; set; }
        #endregion
    }
}
