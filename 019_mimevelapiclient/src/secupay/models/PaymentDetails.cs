/*
 * Payment state: integer amount, cleared marker, a detailed and a simple status each as a numeric
 * code with text, and description plus description_raw strings.
 */
namespace mimevel.apiclient.secupay.models;
public class PaymentDetails
{
    public int amount { get; set; }
    public string cleared { get; set; }
    public int status { get; set; }
    public string status_text { get; set; }
    public int status_simple { get; set; }
    public string status_simple_text { get; set; }
    public string description { get; set; }
    public string description_raw { get; set; }
}
