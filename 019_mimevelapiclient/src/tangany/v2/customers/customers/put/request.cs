/*
 * Body for UpdateCustomer, shaped like Customer; the customer id is also sent in the path.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;

namespace mimevel.apiclient.tangany.v2.customers.customers.put
{
    public class Request : mimevel.apiclient.tangany.v2.customers.models.Customer
    { }
        
}
