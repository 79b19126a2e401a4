/*
 * Customer references from GetCustomersReferences, read from a JSON array of strings.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.get
{
    public class Response : List<String>
    {
    }
}
