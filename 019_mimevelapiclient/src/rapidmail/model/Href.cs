/*
 * Wraps one href string, used for each link in Links.
 */
namespace mimevel.apiclient.rapidmail.model;
public class Href
{
    public string href { get; set; }
}
