/*
 * Identity check record of a natural person, holding the checked document.
 */
namespace mimevel.apiclient.tangany.models
{
    public class Kyc
    {
        public string id { get; set; }
        public string date { get; set; }
        public string method { get; set; }
        public Legitimation document { get; set; }
    }
}
