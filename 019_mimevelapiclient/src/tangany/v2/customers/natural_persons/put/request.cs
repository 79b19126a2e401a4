/*
 * Body for UpdateNaturalPerson, shaped exactly like NaturalPerson.
 */
using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.customers.natural_persons.put
{
    public class Request : models.NaturalPerson
    { }
        
}
