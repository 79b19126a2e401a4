/*
 * Deserialized reply of GetScalarAnswer: a value string and its source string.
 */
namespace mimevel.apiclient.mimevelLlm.llm.tools.scalaranswer;

public class Response
{
    
    public string? source { get; set; }
    
    public string? value { get; set; }
}
