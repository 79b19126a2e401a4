/*
 * Result message: a code with separate texts for the customer and the merchant.
 */
namespace mimevel.apiclient.unzer.models
{
    public class MessageModel
    {
        #region Properties

        public string code { get; set; }
        public string customer { get; set; }
        public string merchant { get; set; }
        #endregion
    }
}
