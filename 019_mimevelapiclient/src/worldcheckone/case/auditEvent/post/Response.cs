/*
 * Holds a page of audit events: the echoed query and sort, a total count, paging figures and the
 * event array. Each event records who acted, when and on which object, and carries a nested
 * details block. That block's three ResultEventDetails share one selected, type and available
 * shape. Pagination here adds totalItems, while the ongoing-screening request declares its own
 * Pagination class without it.
 */
using System;

namespace mimevel.apiclient.worldcheckone.@case.auditEvent.post;

public class Response
{
    public string query { get; set; }
    public string sort { get; set; }
    public int totalResultCount { get; set; }
    public Pagination pagination { get; set; }
    public Result[] results { get; set; }
}

public class Pagination
{
    public int currentPage { get; set; }
    public int itemsPerPage { get; set; }
    public int totalItems { get; set; }
}

public class Result
{
    public string id { get; set; }
    public string objectId { get; set; }
    /// <summary>
    /// Typed as DateTime, unlike updateDate in ongoing-screening results, which stays a string.
    /// </summary>
    public DateTime eventDate { get; set; }
    public string actionedByUserId { get; set; }
    public string actionedByUserName { get; set; }
    public string note { get; set; }
    public string entityType { get; set; }
    public string actionType { get; set; }
    public ResultDetails details { get; set; }
}

public class ResultDetails
{
    public string detailsType { get; set; }
    public string statusCode { get; set; }
    public string screeningState { get; set; }
    public string caseName { get; set; }
    public ResultEventDetails nameTransposition { get; set; }
    public ResultEventDetails ongoingScreeningState { get; set; }
    public ResultEventDetails mediaCheckOngoingScreeningState { get; set; }
}

public class ResultEventDetails
{
    public bool selected { get; set; }
    public string type { get; set; }
    public bool available { get; set; }
}
