/*
 * A name-value pair of strings, used in investor-experience scoring requests.
 */
namespace mimevel.apiclient.vellezo.model
{
    public class CustomField
    {
        public string name { get; set; }
        public string value { get; set; }
    }
}
