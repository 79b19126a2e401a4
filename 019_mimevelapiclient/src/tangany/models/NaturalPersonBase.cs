/*
 * Personal data of a natural person, shared by requests and responses. Dates such as birthDate
 * stay strings, and the nested address and kyc objects are null when the JSON leaves them out.
 */
namespace mimevel.apiclient.tangany.models
{
    public abstract class NaturalPersonBase
    {
        public string id { get; set; }
        public string title { get; set; }
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string gender { get; set; }
        public string birthDate { get; set; }
        public string birthPlace { get; set; }
        public string birthCountry { get; set; }
        public string birthName { get; set; }
        public string nationality { get; set; }
        public Address address { get; set; }
        public string email { get; set; }
        public Kyc kyc { get; set; }
    }
}
