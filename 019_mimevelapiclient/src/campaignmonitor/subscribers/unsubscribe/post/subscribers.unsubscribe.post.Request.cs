/*
 * Body for DesubscribeSubscriber's typed overload, naming the subscriber to remove by email
 * address.
 */
namespace mimevel.apiclient.campaignmonitor.subscribers.unsubscribe.post
{
    public class Request
    {
        public string EmailAddress { get; set; }
    }
}
