/*
 * Reply to an asynchronous custody call, holding only the id GetRequest takes.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.models
{
    public class AsynchronResponse
    {
        public string requestId { get; set; }
    }
}
