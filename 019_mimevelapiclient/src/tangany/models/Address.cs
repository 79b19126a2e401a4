/*
 * Postal address of a natural person, mapped to JSON by property name.
 */
namespace mimevel.apiclient.tangany.models
{
    public class Address
    {
        public string country { get; set; }
        public string city { get; set; }
        public string postcode { get; set; }
        public string streetName { get; set; }
        public string streetNumber { get; set; }
    }
}
