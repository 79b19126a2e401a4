/*
 * Create body with a URL, a single event and an event list.
 */
namespace mimevel.apiclient.unzer.webhook.post
{
    public class Request
    {
        public string url { get; set; }
        public string @event { get; set; }
        public string[] eventList { get; set; }
    }
}
