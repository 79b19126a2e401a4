/*
 * JSON shape of one entry in the array returned by GetClientLists: a list ID and name.
 */
namespace mimevel.apiclient.campaignmonitor.clients.list.get
{
    public class Response
    {
        public string ListID { get; set; }
        public string Name { get; set; }
    }
}
