/*
 * Data holders for the environment info GET reply: owner, versions, titles and customer name as
 * strings, plus system and chart colors.
 */
namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.info.env.@get
{
    public class Response
    {
        public string Owner { get; set; }
        public string Version { get; set; }
        public string CoreVersion { get; set; }
        public Colors SystemColors { get; set; }
        public string[] ChartColors { get; set; }
        public string SystemTitle { get; set; }
        public string CustomerName { get; set; }
    }

    /// <summary>
    /// Named theme colors, each held as a plain string.
    /// </summary>
    public class Colors
    {
        public string Primary { get; set; }
        public string Success { get; set; }
        public string Error { get; set; }
        public string Warning { get; set; }
        public string Info { get; set; }
    }
}
