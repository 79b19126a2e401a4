/*
 * Card details returned with card responses: the card type, account, country code and name, and
 * issuer URL and phone.
 */
namespace mimevel.apiclient.unzer.models
{
    public class CreditCardDetails
    {
        #region Properties

        public string cardType { get; set; }
        public string account { get; set; }
        public string countryIsoA2 { get; set; }
        public string countryName { get; set; }
        public string issuerUrl { get; set; }
        public string issuerPhoneNumber { get; set; }

        #endregion
    }
}
