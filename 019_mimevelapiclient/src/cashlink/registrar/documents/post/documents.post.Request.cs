using Newtonsoft.Json.Linq;
using System.Net.Http;
using mimevel.common;

namespace mimevel.apiclient.cashlink.registrar.documents.post
{
    /// <summary>
    /// Request type in the document post namespace. It declares no members.
    /// </summary>
    public class Request
    {
    }
}
