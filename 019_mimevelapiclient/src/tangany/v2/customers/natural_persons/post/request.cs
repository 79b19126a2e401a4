/*
 * Body for CreateNaturalPerson, shaped exactly like NaturalPerson.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.customers.natural_persons.post
{
    public class Request : models.NaturalPerson
    { }
        
}
