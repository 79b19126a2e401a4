/*
 * Result of GetCustomer: a CustomerResponse, meaning the customer plus status and reason.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;
using mimevel.apiclient.tangany.v2.customers.models;

namespace mimevel.apiclient.tangany.v2.customers.customers.get
{
    public class Response : CustomerResponse
    {}
}
