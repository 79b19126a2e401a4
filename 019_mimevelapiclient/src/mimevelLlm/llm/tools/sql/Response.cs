/*
 * Reply of GenerateSql: the shared agent fields from AgentResponse plus the generated SQL text.
 */
using mimevel.apiclient.mimevelLlm.models;

namespace mimevel.apiclient.mimevelLlm.llm.tools.sql;

public class Response : AgentResponse
{

    public string? sql { get; set; }
}
