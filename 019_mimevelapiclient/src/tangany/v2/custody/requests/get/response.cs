/*
 * Result of GetRequest, tying a request id to its status content and to the trigger it carries.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;

namespace mimevel.apiclient.tangany.v2.custody.requests.get
{
    public class Response
    {
        public string requestId { get; set; }
        public Content content { get; set; }
        public Trigger trigger { get; set; }
    }
        
}
