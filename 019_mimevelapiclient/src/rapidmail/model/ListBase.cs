/*
 * Abstract base adding links and paging counters (page, size, page count, total) to list
 * responses.
 */
namespace mimevel.apiclient.rapidmail.model;
public abstract class ListBase
{
    public Links _links { get; set; }
    public int page_count { get; set; }
    public int page_size { get; set; }
    public int total_items { get; set; }
    public int page { get; set; }

}
