/*
 * Deserialized reply of GetEmbeddings: the model name and the embeddings as lists of doubles.
 */
namespace mimevel.apiclient.mimevelLlm.llm.priv.embed;

public class Response
{
    public string? model { get; set; }
    public List<List<double>>? embeddings { get; set; }
}
