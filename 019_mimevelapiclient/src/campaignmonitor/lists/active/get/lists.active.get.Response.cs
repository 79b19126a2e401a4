/*
 * Page returned by GetActiveSubscribers: BaseList paging fields plus the subscriber records in
 * Result.
 */
using Newtonsoft.Json;

using mimevel.apiclient.campaignmonitor.model;

namespace mimevel.apiclient.campaignmonitor.lists.active.get
{
    public class Response : BaseList
    {
        public subscribers.get.Response[] Result { get; set; }
    }
}
