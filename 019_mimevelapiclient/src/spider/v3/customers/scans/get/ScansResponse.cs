/*
 * Scan list from the GetCustomersScans overload that takes offset and limit; either one is sent
 * only when non-zero, so 0 leaves the parameter out.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.scans.get
{
    public class Response : List<CustomerScan>
    {
    }

    public class CustomerScan
    {
        /// <summary>
        /// Same kind of id as the Int32 returned by the other GetCustomersScans overload, which
        /// starts a scan by name.
        /// </summary>
        public Int32 id { get; set; }
        public String name { get; set; }
        public Boolean activeOnly { get; set; }
        public Int64 startTime { get; set; }
        public Int64 stopTime { get; set; }
        /// <summary>
        /// PENDING, RUNNING, COMPLETED, STOPPED, TERMINATED 
        /// </summary>
        public String state { get; set; }
        /// <summary>
        /// Per-scan customer counters, reported alongside state and message.
        /// </summary>
        public Int32 totalCustomers { get; set; }
        public Int32 invalidCustomers { get; set; }
        public Int32 processedCustomers { get; set; }
        public Int32 skippedCustomers { get; set; }
        public Int32 failedCustomers { get; set; }
        public String message { get; set; }
    }
}
