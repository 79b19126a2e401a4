/*
 * Created investment as returned, plus the HTTP status code, a list of error codes and raw JSON
 * validation errors.
 */
using Newtonsoft.Json.Linq;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.investments.post
{
    public class Response : models.Investment
    {
        // http error code
        public int status_code { get; set; }

        public string[] error_codes { get; set; }

        public JObject validation_errors { get; set; }
    }
}
