/*
 * One entry of AgentResponse.tools: a tool name and its list of named arguments.
 */
namespace mimevel.apiclient.mimevelLlm.models;

public class ToolCall
{
    
    public string? name { get; set; }
    

    public List<ToolArgument>? arguments { get; set; }
}
