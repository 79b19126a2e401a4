/*
 * Request body that names a query and its input values; inputs starts empty rather than null.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.data_containers.post
{
    public class Request
    {
        public string queryId { get; set; }
        public Dictionary<string, string> inputs { get; set; } = new Dictionary<string, string>();
    }
}
