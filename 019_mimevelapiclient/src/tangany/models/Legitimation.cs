/*
 * Identity document of a Kyc record. All values, dates included, are plain strings passed through
 * without parsing.
 */
namespace mimevel.apiclient.tangany.models
{
    public class Legitimation
    {
        public string country { get; set; }
        public string nationality { get; set; }
        public string number { get; set; }
        public string issuedBy { get; set; }
        public string issueDate { get; set; }
        public string validUntil { get; set; }
        public string type { get; set; } 
    }
}
