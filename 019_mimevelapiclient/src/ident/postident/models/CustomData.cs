/*
 * Five free-form custom strings, created empty by both request constructors and returned in
 * signing case responses.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class CustomData {
        public string custom1 { get; set; }
        public string custom2 { get; set; }
        public string custom3 { get; set; }
        public string custom4 { get; set; }
        public string custom5 { get; set; }
    }
}
