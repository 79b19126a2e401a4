/*
 * One entry from an import reply: the kyc, url, key and actionId strings.
 */
namespace mimevel.apiclient.vellezo.model
{
    public class IdentLink
    {
        public string kyc { get; set; }
        public string url { get; set; }
        public string key { get; set; }
        public string actionId { get; set; }
    }
}
