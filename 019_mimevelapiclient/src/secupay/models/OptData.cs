/*
 * Holds a disclaimer-acceptance value and a language, both as strings.
 */
namespace mimevel.apiclient.secupay.models;
public class OptData
{
    public string has_accepted_disclaimer { get; set; }
    public string language { get; set; }
}
