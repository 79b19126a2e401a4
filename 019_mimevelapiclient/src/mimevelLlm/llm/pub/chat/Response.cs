/*
 * Reply type of GetChat; it adds nothing to the inherited chat-completions response shape.
 */
namespace mimevel.apiclient.mimevelLlm.llm.pub.chat;

public class Response : mimevel.apiclient.openai.openai.deployments.chat.completions.Response
{
}
