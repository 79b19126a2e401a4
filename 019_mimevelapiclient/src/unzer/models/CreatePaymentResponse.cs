/*
 * Base of the payment-type responses, giving each an id and a method.
 */
namespace mimevel.apiclient.unzer.models
{
    public class CreatePaymentResponse
    {
        #region Properties

        public string id { get; set; }
        public string method { get; set; }

        #endregion
    }
}
