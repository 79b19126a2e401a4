/*
 * Create result that adds to the inherited id and method: a nullable recurring flag, customer id,
 * geolocation, email as a nullable bool, and a connector.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.types.paypal.post
{
    public class Response : CreatePaymentResponse
    {
        #region Properties

        public bool? recurring { get; set; }
        public string customerId { get; set; }
        public GeoLocation geoLocation { get; set; }
        public bool? email { get; set; }
        public string connector { get; set; }

        #endregion
    }
}
