/*
 * Returned by the GET challenge call; Authenticate hashes both fields and keeps key as the session
 * key.
 */
using System;

namespace mimevel.apiclient.spider.v3.challenge.get
{
    public class Response
    {
        public String key { get; set; }
        public String challenge { get; set; }
    }
}
