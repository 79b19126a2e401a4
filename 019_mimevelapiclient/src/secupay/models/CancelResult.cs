/*
 * Cancellation outcome: new transaction id, remaining amount and a refund-waiting flag.
 */
namespace mimevel.apiclient.secupay.models;
public class CancelResult
{
    public string new_trans_id { get; set; }
    public int remaining_amount { get; set; }
    public bool refund_waiting_for_payment { get; set; }
}
