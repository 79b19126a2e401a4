/*
 * Derives from the request, so it echoes query, sort and paging. It adds a total count and, per
 * case, counts of new and updated results.
 */
namespace mimevel.apiclient.worldcheckone.@case.ongoingScreening.post;

public class Response : Request
{
    public int totalResultCount { get; set; }
    public OngoingScreeningResult[] results { get; set; }
}

public class OngoingScreeningResult
{
    public string caseSystemId { get; set; }
    public string updateDate { get; set; }
    public int numberOfNewResults { get; set; }
    public int numberOfUpdatedResults { get; set; }
}
