/*
 * Snapshot shapes: a list of holders at a block. The post and get responses share one SnapShot
 * layout.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.cashlink.contract.snapshot
{
    public class Holder
    {
        public string address;
        public string amount;
    }

    public class SnapShot
    {
        public string id { get; set; }
        public string status { get; set; }
        public string block { get; set; }
        public List<Holder> holders { get; set; }
        /// <summary>
        /// Starts at DateTime.MinValue until a value is assigned.
        /// </summary>
        public DateTime time = DateTime.MinValue;
        public error.Error error { get; set; }
    }
}

namespace mimevel.apiclient.cashlink.contract.snapshot.post
{
    public class Request
    {
        /// <summary>
        /// Defaults time to five seconds before now in UTC. For example, at 12:00:10 UTC it sets
        /// 12:00:05 UTC.
        /// </summary>
        public Request()
        {
            DateTime d = DateTime.Now;
            d = d.ToUniversalTime();
            time = d.AddSeconds(-5);
        }

        public DateTime time { get; set; }
    }

    public class Response : SnapShot
    {
    }
}

namespace mimevel.apiclient.cashlink.contract.snapshot.get
{
    public class Response : SnapShot
    {
    }
}
