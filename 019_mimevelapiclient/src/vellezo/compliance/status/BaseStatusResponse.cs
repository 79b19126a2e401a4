/*
 * Status fields shared by the three compliance lookups; status stays a plain integer.
 */
using System;

namespace mimevel.apiclient.vellezo.compliance.status
{
    public class BaseStatusResponse
    {
        public string key { get; set; }
        public DateTime modified { get; set; }
        public int status { get; set; }
    }
}
