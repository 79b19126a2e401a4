/*
 * Basket line with item type, article data and integer quantity, tax, total and price, plus plan,
 * contract and transaction references.
 */
namespace mimevel.apiclient.secupay.models;
public class Basket
{
    public string item_type { get; set; }
    public string article_number { get; set; }
    public int quantity { get; set; }
    public string name { get; set; }
    public string model { get; set; }
    public string ean { get; set; }
    public int tax { get; set; }
    public int total { get; set; }
    public int price { get; set; }
    public string apikey { get; set; }
    public string plan_id { get; set; }
    public string start_at { get; set; }
    public string transaction_hash { get; set; }
    public string contract_id { get; set; }
    public string reference_id { get; set; }
    /// <summary>
    /// Nests further Basket items, so a basket can form a tree; left null when not set.
    /// </summary>
    public Basket[] sub_basket { get; set; }
}
