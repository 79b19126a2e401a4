/*
 * Holds a string id, an integer trans_id and a reference id.
 */
namespace mimevel.apiclient.secupay.models;
public class SubTransaction
{
    public string id { get; set; }
    public int trans_id { get; set; }
    public string reference_id { get; set; }
}
