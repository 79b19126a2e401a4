/*
 * Paged recipient list: ListBase paging fields plus the embedded recipient records.
 */
using mimevel.apiclient.rapidmail.model;


namespace mimevel.apiclient.rapidmail.recipients.list.get;

public class Response : ListBase
{
    public Embedded _embedded { get; set; }
}
