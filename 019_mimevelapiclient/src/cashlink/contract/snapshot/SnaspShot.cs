/*
 * Holds one snapshot result: its id, status, block, time, holders and an Error.
 */
using System;
using System.Collections.Generic;
using mimevel.apiclient.cashlink.error;

namespace mimevel.apiclient.cashlink.contract.snapshot
{
    public class SnaspShot
    {
        public string id { get; set; }
        public string status { get; set; }
        public string block { get; set; }
        /// <summary>
        /// Unlike the other members this is a field rather than a property, and it starts at
        /// DateTime.MinValue, so an unset time reads as MinValue, not null.
        /// </summary>
        public DateTime time = DateTime.MinValue;
        public List<Holder> holders { get; set; }
        public Error error { get; set; }
    }
}
