/*
 * Natural person as sent and received; selfDeclaredAsPep reads false when the JSON leaves it out.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;

namespace mimevel.apiclient.tangany.v2.customers.models
{
    public class NaturalPerson : NaturalPersonBase
    {
        public bool selfDeclaredAsPep { get; set; }
    }
}
