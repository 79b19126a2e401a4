/*
 * Unlike the other result models, every field here is a plain string. Document values therefore
 * carry no per-field status.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class ResultIdentificationDocument {
        public string type { get; set; }
        public string number { get; set; }
        public string dateIssued { get; set; }
        public string dateOfExpiry { get; set; }
        public string authority { get; set; }
        public string countryOfDocument { get; set; }
    }
}
