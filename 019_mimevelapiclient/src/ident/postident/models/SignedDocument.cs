/*
 * One document returned by a signing case, with reference id, file name, MIME type and content
 * held as strings.
 */
namespace mimevel.apiclient.ident.postident.models {
    public class SignedDocument {
        public string referenceId { get; set; }
        public string mimeType { get; set; }
        public string fileName { get; set; }
        public string documentData { get; set; }
    }
}
