/*
 * Card creation result that adds to the inherited id and method: nullable error, success and
 * pending flags, the card fields echoed back, threeds as a nullable bool (the read response holds
 * _3ds as a string), card details and geolocation.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.types.card.post
{
    public class Response : CreatePaymentResponse
    {
        #region Properties

        public bool? error { get; set; }
        public bool? success { get; set; }
        public bool? pending { get; set; }
        public string number { get; set; }
        public string brand { get; set; }
        public string expiryDate { get; set; }
        public string cvc { get; set; }
        public bool? threeds { get; set; }
        public string cardHolder { get; set; }
        public CreditCardDetails cardDetails { get; set; }
        public GeoLocation geoLocation { get; set; }
        #endregion
    }
}
