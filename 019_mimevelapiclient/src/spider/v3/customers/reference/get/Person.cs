/*
 * Person returned by GetCustomer when the JSON type equals PERSON; it reuses Name and Date from
 * the post namespace, so read and written shapes match.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.reference.get
{
    public class Person : Response
    {
        public List<customers.post.Name> names { get; set; } = new List<customers.post.Name>();
        public List<customers.post.Date> datesOfBirth { get; set; } = new List<customers.post.Date>();
        public List<String> citizenships { get; set; } = new List<String>();
    }
}
