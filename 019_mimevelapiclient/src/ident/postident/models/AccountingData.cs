/*
 * Holds an accounting number and product string, used by both the identification and the signing
 * case responses.
 */
namespace mimevel.apiclient.ident.postident.models {
    public class AccountingData {
        public string accountingNumber { get; set; }
        public string accountingProduct { get; set; }
    }
}
