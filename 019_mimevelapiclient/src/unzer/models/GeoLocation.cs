/*
 * Client IP and two-letter country code attached to payment-type responses.
 */
namespace mimevel.apiclient.unzer.models
{
    public class GeoLocation
    {
        #region Properties

        public string clientIp { get; set; }
        public string countryIsoA2 { get; set; }
        #endregion
    }
}
