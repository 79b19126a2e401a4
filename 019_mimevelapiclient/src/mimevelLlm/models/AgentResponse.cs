/*
 * Agent reply shape shared by the sql and orchestrator responses: a finished flag, reply text and
 * a list of tool calls.
 */
namespace mimevel.apiclient.mimevelLlm.models;

public class AgentResponse
{
    public bool finished { get; set; }
    
    public string? reply { get; set; }
    
    public List<ToolCall>? tools { get; set; }
}
