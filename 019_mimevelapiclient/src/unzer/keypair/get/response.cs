namespace mimevel.apiclient.unzer.keypair.get
{
    /// <summary>
    /// The key pair with the names of the payment types it may use.
    /// </summary>
    public class Response
    {
        #region Properties

        public string publicKey { get; set; }
        public string privateKey { get; set; }
        public string[] availablePaymentTypes { get; set; }
        public string secureLevel { get; set; }
        public string alias { get; set; }
        public string merchantName { get; set; }
        public string merchantAddress { get; set; }
        #endregion
    }
}
