using mimevel.apiclient.mimevelLlm.models;

// ReSharper disable once CheckNamespace
namespace mimevel.apiclient.mimevelLlm.llm.tools.orchestrator;

/// <summary>
/// Adds nothing to AgentResponse; it only gives the orchestrator its own type.
/// </summary>
public class Response: AgentResponse
{
    
}
