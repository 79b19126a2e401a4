/*
 * Customer as returned by the service, with added status and reason strings.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.customers.models
{
    public class CustomerResponse : Customer
    {
        public string status { get; set; }
        public string reason { get; set; }
    }
}
