/*
 * Request body that GetEmbeddings serializes as JSON; input holds the strings to embed.
 */
namespace mimevel.apiclient.mimevelLlm.llm.priv.embed;

public class Request
{
    public string[]? input { get; set; }
}
