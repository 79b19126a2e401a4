namespace mimevel.apiclient.gitlab.namespaces
{
    /// <summary>
    /// A user or group namespace; kind is "user" or "group".
    /// </summary>
    public class Response
    {
        public int id { get; set; }
        public string name { get; set; }
        public string path { get; set; }
        public string kind { get; set; }
        public string full_path { get; set; }
        public int? parent_id { get; set; }
        public string web_url { get; set; }
    }
}
