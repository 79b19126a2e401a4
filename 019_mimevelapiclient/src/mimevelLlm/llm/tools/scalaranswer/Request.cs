/*
 * Holds a prompt and a datatype name, the same pair GetScalarAnswer sends as form fields.
 */
namespace mimevel.apiclient.mimevelLlm.llm.tools.scalaranswer;

public class Request
{
    public string? prompt { get; set; }
    
    public string? datatype { get; set; }
}
