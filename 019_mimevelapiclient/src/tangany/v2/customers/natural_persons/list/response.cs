/*
 * Page of GetNaturalPersons results: the paging fields plus the natural persons, each a full
 * personal record.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;
using mimevel.apiclient.tangany.v2.customers.models;

namespace mimevel.apiclient.tangany.v2.customers.natural_persons.list
{
    public class Response : ListResponseBase
    {
        public List<NaturalPerson> items { get; set; }
    }
}
