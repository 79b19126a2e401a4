/*
 * Carries a single query string; the ongoing-screening request class derives from it.
 */
namespace mimevel.apiclient.worldcheckone.@case.auditEvent.post;

public class Request
{
    public string query { get; set; }
}
