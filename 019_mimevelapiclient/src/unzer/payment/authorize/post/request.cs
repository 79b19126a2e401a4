/*
 * Authorize body: a decimal amount, currency, return URL, and the resource ids it applies to.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.payment.authorize.post
{
    public class Request
    {
        #region Properties

        public decimal amount { get; set; }
        public string currency { get; set; }
        public string returnUrl { get; set; }
        public ResourcesModel resources { get; set; }
        #endregion
    }
}
