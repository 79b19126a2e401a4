/*
 * Holds mobile, email and epost contact strings, used as a signer's contact data in signing
 * requests.
 */
namespace mimevel.apiclient.ident.postident.models
{
    public class ContactData {
        public string mobilePhone { get; set; }
        public string email { get; set; }
        public string epost { get; set; }
    }
}
