/*
 * Holds two project models. License has a key, names and URLs. SharedWithGroup names a group the
 * project is shared with and gives that group's integer access level.
 */
namespace mimevel.apiclient.gitlab.project.get
{
    public class License
    {
        public string key { get; set; }
        public string name { get; set; }
        public string nickname { get; set; }
        public string html_url { get; set; }
        public string source_url { get; set; }
    }

    public class SharedWithGroup
    {
        public int group_id { get; set; }
        public string group_name { get; set; }
        public string group_full_path { get; set; }
        public int group_access_level { get; set; }
    }

}
