/*
 * Page returned by GetDesubscribers, with exactly the same shape as the active-subscribers page.
 */
using Newtonsoft.Json;

using mimevel.apiclient.campaignmonitor.model;

namespace mimevel.apiclient.campaignmonitor.lists.unsubscribed.get
{
    public class Response : active.get.Response
    {
    }
}
