/*
 * Bulk delete result: an events array of single-webhook delete results.
 */
namespace mimevel.apiclient.unzer.webhooks.delete
{
    public class Response
    {
        #region Properties

        public webhook.delete.Response[] events { get; set; }

        #endregion

    }
}
