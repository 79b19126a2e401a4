/*
 * An abstract base for settings common to identification and signing processes. Only the derived
 * request classes can be instantiated.
 */
namespace mimevel.apiclient.ident.postident.models {
    public abstract class ProcessData {
        public string targetCountry { get; set; }
        public string preferredLanguage { get; set; }
        public string webHookUrl { get; set; }
        public string referenceId { get; set; }
    }
}
