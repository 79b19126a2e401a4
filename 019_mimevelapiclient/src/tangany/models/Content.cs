/*
 * State of a custody request: status, stage, timestamps, and an untyped output left as
 * deserialised.
 */
using System;

namespace mimevel.apiclient.tangany.models
{
    public class Content
    {
        public string status { get; set; }
        public string stage { get; set; }
        public DateTime created { get; set; }
        public DateTime updated { get; set; }
        
        public Object output { get; set; }
    }
}
