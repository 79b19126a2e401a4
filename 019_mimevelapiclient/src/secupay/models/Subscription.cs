/*
 * Holds an integer id and a purpose string.
 */
namespace mimevel.apiclient.secupay.models;
public class Subscription
{
    public string purpose { get; set; }
    public int id { get; set; }
}
