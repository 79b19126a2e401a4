/*
 * Body for AddSubscriber, serialized to JSON bytes by its typed overload. It holds the name,
 * custom fields, resubscribe and autoresponder flags, and consent.
 */
using mimevel.apiclient.campaignmonitor.model;

namespace mimevel.apiclient.campaignmonitor.subscribers.post
{
    public class Request
    {
        public string Name { get; set; }
        public CustomField[] CustomFields { get; set; }
        public bool Resubscribe { get; set; }
        public bool RestartSubscriptionBasedAutoresponders { get; set; }
        public string ConsentToTrack { get; set; }
    }
}
