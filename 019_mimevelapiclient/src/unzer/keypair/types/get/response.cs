/*
 * Shape of a key-pair lookup result: the key pair, merchant name and address, several settings
 * flags and a list of payment types. Each payment type lists its support entries, each giving
 * brands, countries, a channel and currencies. validateBasket and captchaFeatureEnable are
 * strings, while the two enable flags are plain bools.
 */
namespace mimevel.apiclient.unzer.keypair.types.get
{
    public class Response
    {
        #region Properties

        public string publicKey { get; set; }
        public string privateKey { get; set; }
        public string secureLevel { get; set; }
        public string alias { get; set; }
        public string merchantName { get; set; }
        public string merchantAddress { get; set; }
        public PaymentType[] paymentTypes { get; set; }
        public string validateBasket { get; set; }
        public string captchaFeatureEnable { get; set; }
        public string coreId { get; set; }
        public bool enableMandatory3dsEmail { get; set; }
        public bool enableCrossChannelReferencing { get; set; }
        #endregion
    }
    #region Types

    public class Support
    {
        #region Properties

        public string[] brands { get; set; }
        public string[] countries { get; set; }
        public string channel { get; set; }
        public string[] currency { get; set; }
        #endregion
    }
    public class PaymentType
    {
        #region Properties

        public Support[] supports { get; set; }
        public string type { get; set; }
        public string allowCustomerTypes { get; set; }
        public bool allowCreditTransaction { get; set; }
        /// <summary>
        /// Named _3ds because a C# identifier cannot start with a digit; how it maps to a JSON key
        /// depends on the serializer setup.
        /// </summary>
        public bool _3ds { get; set; }
        #endregion
    }
    #endregion
}
