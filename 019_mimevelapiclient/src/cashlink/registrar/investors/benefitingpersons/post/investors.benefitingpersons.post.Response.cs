/*
 * Beneficiary creation response: BenefitingPerson fields plus the HTTP status code, a list of
 * error codes and validation errors kept as raw JSON.
 */
using Newtonsoft.Json.Linq;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investors.benefitingpersons.post
{
    public class Response : models.BenefitingPerson
    {
        // http error code
        public int status_code { get; set; }

        public string[] error_codes { get; set; }

        public JObject validation_errors { get; set; }
    }
}
