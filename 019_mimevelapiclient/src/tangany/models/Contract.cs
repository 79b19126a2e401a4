/*
 * One contract of a customer; type is standard unless set otherwise before sending.
 */
namespace mimevel.apiclient.tangany.models
{
    public class Contract
    {
        public string signedDate { get; set; }
        public string cancelledDate { get; set; }
        public string type { get; set; } = "standard"; //standard, restricted, shared
    }
}
