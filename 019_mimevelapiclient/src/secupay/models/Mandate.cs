/*
 * SEPA mandate data: mandate id, IBAN, BIC, type, status, identification and creditor id, all kept
 * as strings.
 */
namespace mimevel.apiclient.secupay.models;
public class Mandate
{
    public string sepa_mandate_id { get; set; }
    public string iban { get; set; }
    public string bic { get; set; }
    public string type { get; set; }
    public string status { get; set; }
    public string identification { get; set; }
    public string creditor_id { get; set; }
}
