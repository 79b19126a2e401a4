/*
 * Payment state given as a numeric code paired with its name.
 */
namespace mimevel.apiclient.unzer.models
{
    public class PaymentState
    {
        #region Properties


        public int state { get; set; }
        public string name { get; set; }
        #endregion
    }
}
