/*
 * Chat completion body: only the messages array that ChatCompletion serializes.
 */
using mimevel.apiclient.openai.models;

namespace mimevel.apiclient.openai.openai.deployments.chat.completions;

public class Request
{
    public Message[] messages { get; set; }

    public Request()
    {

    }
}
