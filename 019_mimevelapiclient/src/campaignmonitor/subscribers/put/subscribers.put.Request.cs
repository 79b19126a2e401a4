/*
 * Body type with no members for UpdateSubscriber's typed overload, which serializes it before
 * sending.
 */
using Newtonsoft.Json;

namespace mimevel.apiclient.campaignmonitor.subscribers.put
{
    public class Request
    {
    }
}
