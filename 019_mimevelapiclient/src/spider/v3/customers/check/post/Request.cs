/*
 * Body for StartCustomersCheck, sent as a bare JSON array of strings because the class is the list
 * itself.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.check.post
{
    public class Request : List<String>
    {
    }
}
