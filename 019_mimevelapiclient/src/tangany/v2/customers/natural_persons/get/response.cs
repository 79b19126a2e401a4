/*
 * Result of GetNaturalPerson: the full natural-person record, including the selfDeclaredAsPep
 * flag.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;
using mimevel.apiclient.tangany.v2.customers.models;

namespace mimevel.apiclient.tangany.v2.customers.natural_persons.get
{
    public class Response : NaturalPerson
    { }
        
}
