/*
 * Import job state: integer id, status, and created, started and finished times kept as strings,
 * plus links.
 */
using mimevel.apiclient.rapidmail.model;

namespace mimevel.apiclient.rapidmail.recipients.import.post;
public class Response
{
    public Links _links { get; set; }
    public int id { get; set; }
    public string status { get; set; }
    public string created { get; set; }
    public string finished { get; set; }
    public string started { get; set; }
}
