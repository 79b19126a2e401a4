/*
 * Item entry with type, reference, transaction hash, transaction and container ids as strings, and
 * an integer total.
 */
namespace mimevel.apiclient.secupay.models;
public class TransactionItem
{
    public string item_type { get; set; }
    public string reference_id { get; set; }
    public string transaction_hash { get; set; }
    public string transaction_id { get; set; }
    public string container_id { get; set; }
    public int total { get; set; }
}
