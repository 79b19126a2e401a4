/*
 * One issue in a ReviewCode result: a line number, a type, a description, a recommendation and a
 * resource reference.
 */
namespace mimevel.apiclient.mimevelLlm.models;

public class CodeIssue
{
    public int line { get; set; }

    public string? type { get; set; }

    public string? description { get; set; }

    public string? recommendation { get; set; }

    public string? resource { get; set; }
    
}
