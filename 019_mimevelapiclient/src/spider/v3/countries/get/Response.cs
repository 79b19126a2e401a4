/*
 * Countries result, deserialized straight into a string-to-string map with no members of its own.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.countries.get
{
    public class Response : Dictionary<string, string>
    {

    }
}
