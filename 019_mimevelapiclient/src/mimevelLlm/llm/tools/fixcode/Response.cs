/*
 * Deserialized reply of FixCode: the returned code, line-based Fix entries, and free-text remarks,
 * suggestions and a link.
 */
using mimevel.apiclient.mimevelLlm.models;

namespace mimevel.apiclient.mimevelLlm.llm.tools.fixcode;

public class Response
{

    public string? code { get; set; }

    public List<Fix>? fixes { get; set; }

    public string? remarks { get; set; }

    public string? suggestions { get; set; }

    public string? link { get; set; }
}
