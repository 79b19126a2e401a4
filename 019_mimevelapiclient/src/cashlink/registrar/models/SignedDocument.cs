/*
 * Reference to a signed document by ID, with its category and subject, listed when an investment
 * is created.
 */
namespace mimevel.apiclient.cashlink.registrar.models
{
    public class SignedDocument
    {
        public string document_id { get; set; }
        public string category { get; set; }
        public string subject { get; set; }
    }
}
