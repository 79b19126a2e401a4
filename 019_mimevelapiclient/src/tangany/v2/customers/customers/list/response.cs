/*
 * Page of GetCustomers results. items is a public field rather than a property, which Newtonsoft
 * maps by default.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;
using mimevel.apiclient.tangany.v2.customers.models;

namespace mimevel.apiclient.tangany.v2.customers.customers.list
{
    public class Response : ListResponseBase
    {
        public List<CustomerResponse> items;
    }
}
