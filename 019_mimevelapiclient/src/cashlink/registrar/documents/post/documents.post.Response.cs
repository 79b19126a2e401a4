using Newtonsoft.Json.Linq;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.documents.post
{
    /// <summary>
    /// Response that adds nothing to models.Document, so its shape is exactly that type's.
    /// </summary>
    public class Response: models.Document
    {
    }
}
