/*
 * Groups the self, first and last Href links of a response.
 */
namespace mimevel.apiclient.rapidmail.model;
public class Links
{
    public Href self { get; set; }
    public Href first { get; set; }
    public Href last { get; set; }
}
