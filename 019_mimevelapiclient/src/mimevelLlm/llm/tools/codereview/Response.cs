/*
 * Deserialized reply of ReviewCode: the revised code text, a list of CodeIssue entries and a
 * summary.
 */
using mimevel.apiclient.mimevelLlm.models;

namespace mimevel.apiclient.mimevelLlm.llm.tools.codereview;

public class Response
{
    public string? updated_code { get; set; }
    public CodeIssue[]? issues { get; set; }
    public string? summary { get; set; }
}
