/*
 * Pairs a returned value with its status string, and both are plain strings.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class ResultValue {
        public string value { get; set; }
        public string status { get; set; }
    }
}
