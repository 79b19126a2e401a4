/*
 * List result: events is a public field, not a property, holding the webhook records.
 */
namespace mimevel.apiclient.unzer.webhooks.get
{
    public class Response
    {
        #region Properties

        public webhook.get.Response[] events;

        #endregion

    }
}
