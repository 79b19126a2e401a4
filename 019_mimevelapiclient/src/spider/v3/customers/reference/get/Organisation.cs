/*
 * Organisation returned by GetCustomer when the JSON type is anything other than PERSON, with the
 * same names and identifications as the create shape.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.reference.get
{
    public class Organisation: Response
    {
        public List<String> names { get; set; } = new List<String>();
        public List<customers.post.OrganisationIdentification> identifications { get; set; } = new List<customers.post.OrganisationIdentification>();
    }
}
