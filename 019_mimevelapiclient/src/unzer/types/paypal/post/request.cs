namespace mimevel.apiclient.unzer.types.paypal.post
{
    /// <summary>
    /// The PayPal type needs no data; the buyer's e-mail address is optional.
    /// </summary>
    public class Request
    {
        public string email { get; set; }
    }
}
