/*
 * Chat request body, a message array, posted as JSON by GetChat, GenerateSql and
 * GetOrchestratorAnswer.
 */
using mimevel.apiclient.openai.models;

namespace mimevel.apiclient.mimevelLlm.llm.pub.chat;

public class Request
{
    public Message[]? messages { get; set; }
}
