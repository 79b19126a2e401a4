/*
 * Key and value pair for one subscriber custom field, used in both requests and responses.
 */
namespace mimevel.apiclient.campaignmonitor.model
{
    public class CustomField
    {
        public string Key { get; set; }
        public string Value { get; set; }

    }
}
