/*
 * Delete result that holds only an id.
 */
namespace mimevel.apiclient.unzer.webhook.delete
{
    public class Response
    {
        #region Properties

        public string id { get; set; }

        #endregion
    }
}
