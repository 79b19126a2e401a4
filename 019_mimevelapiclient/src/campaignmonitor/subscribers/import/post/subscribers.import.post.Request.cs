/*
 * Body shape for a bulk import: a Subscribers array plus resubscribe and autoresponder flags.
 * ImportSubscribers accepts only raw bytes, so callers serialize this themselves.
 */
using Newtonsoft.Json;

namespace mimevel.apiclient.campaignmonitor.subscribers.import.post
{
    public class Request
    {
        public Request[] Subscribers { get; set; }
        public bool Resubscribe { get; set; }

        public bool QueueSubscriptionBasedAutoResponders { get; set; }
        public bool RestartSubscriptionBasedAutoresponders { get; set; }

    }
}
