/*
 * Company details for an investor. The pattern on country must match the whole value, three
 * capital letters: DEU passes, while de or GERM fail and null or empty values are not rejected. It
 * takes effect only when data-annotation validation runs; JSON serialization alone doesn't check
 * it.
 */
using System.ComponentModel.DataAnnotations;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class LegalPerson
    {
        public string city { get; set; }
        public string commercial_register { get; set; }
        public string commercial_register_number { get; set; }
        public string company_identity_proof_id { get; set; }
        public string company_name { get; set; }
        public string company_structure_proof { get; set; }
        [RegularExpression("[A-Z]{3}", ErrorMessage = "3 digit country code")]
        public string country { get; set; }
        public string phone { get; set; }
        public string street { get; set; }
        public string zip { get; set; }
    }
}
