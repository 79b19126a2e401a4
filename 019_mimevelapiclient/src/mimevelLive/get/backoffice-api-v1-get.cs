/*
 * Shapes the search response: Response wraps Result, which holds data rows as lists of strings,
 * untyped dak and meta lists, and a numeric timestamp.
 */
namespace mimevel.apiclient.mimevelLive.@get
{
    public class Response
    {
        public Result result { get; set; }
    }

    public class Data
    {
        public string app { get; set; }
        public string entity { get; set; }
        public string owner { get; set; }
        public string key { get; set; }
        public string title { get; set; }
    }

    public class Result
    {
        public List<List<string>> data { get; set; }
        public List<object> dak { get; set; }
        public List<object> meta { get; set; }
        public long timestamp { get; set; }
    }
}
