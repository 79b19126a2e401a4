/*
 * One webhook: id, target URL and event; @event escapes the C# keyword event.
 */
namespace mimevel.apiclient.unzer.webhook.get
{
    public class Response
    {
        #region Properties

        public string id { get; set; }
        public string url { get; set; }
        public string @event { get; set; }

        #endregion
    }
}
