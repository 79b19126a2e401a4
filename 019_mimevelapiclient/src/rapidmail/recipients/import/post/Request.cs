/*
 * Pairs a numeric recipient list id with a File holding content and type.
 */
using mimevel.apiclient.rapidmail.model;

namespace mimevel.apiclient.rapidmail.recipients.import.post;
public class Request
{
    public int recipientlist_id { get; set; }

    public mimevel.apiclient.rapidmail.model.File file { get; set; }
}
