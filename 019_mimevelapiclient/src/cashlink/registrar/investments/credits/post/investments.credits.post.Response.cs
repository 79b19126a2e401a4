/*
 * Same fields as the credit read response, declared separately: credit id, investment link and
 * status, then the HTTP status code, error codes and raw JSON validation errors.
 */
using Newtonsoft.Json.Linq;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investments.credits.post
{
    public class Response
    {
        public string id { get; set; }
        public string investment_id { get; set; }
        public string status { get; set; }
        // http error code
        public int status_code { get; set; }

        public string[] error_codes { get; set; }

        public JObject validation_errors { get; set; }
    }
}
