/*
 * A group as returned by the groups calls, with its child groups nested as the same type to any
 * depth.
 */
using System;

namespace mimevel.apiclient.worldcheckone.group.@get
{
    public class Response
    {
        public String id { get; set; }
        public String name { get; set; }
        public String parentId { get; set; }
        public Boolean hasChildren { get; set; }
        public String status { get; set; }
        public Response[] children { get; set; }
    }
}
