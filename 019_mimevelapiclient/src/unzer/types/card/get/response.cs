/*
 * Card read result that adds to the inherited id and method: number, brand, email, expiry, holder,
 * cvc, 3ds held as a string, card details, geolocation and processing ids; recurring may be null.
 */
using mimevel.apiclient.unzer.models;

namespace mimevel.apiclient.unzer.types.card.get
{
    public class Response : CreatePaymentResponse
    {
        #region Properties

        public bool? recurring { get; set; }
        public string number { get; set; }
        public string brand { get; set; }
        public string email { get; set; }
        public string _3ds { get; set; }
        public string cvc { get; set; }
        public string expiryDate { get; set; }
        public string cardHolder { get; set; }
        public CreditCardDetails cardDetails { get; set; }
        public GeoLocation geoLocation { get; set; }
        public ProcessingModel processing { get; set; }
        #endregion
    }
}
