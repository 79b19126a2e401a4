/*
 * Holds two path strings: a web path and a delete API path.
 */
namespace mimevel.apiclient.gitlab.package.model
{
    public class Links
    {
        public string web_path { get; set; }
        public string delete_api_path { get; set; }
    }
}
