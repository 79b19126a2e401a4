/*
 * Extends the audit-event request, keeping its query and adding sort columns and paging.
 * Pagination here resolves to this namespace's own class, which has no totalItems.
 */
using mimevel.apiclient.worldcheckone.@case.auditEvent.post;

namespace mimevel.apiclient.worldcheckone.@case.ongoingScreening.post;

public class Request : mimevel.apiclient.worldcheckone.@case.auditEvent.post.Request
{
    public Sort[] sort { get; set; }
    public Pagination pagination { get; set; }
}

public class Sort
{
    public string columnName { get; set; }
    public string order { get; set; }
}
public class Pagination
{
    public int currentPage { get; set; }
    public int itemsPerPage { get; set; }
}
