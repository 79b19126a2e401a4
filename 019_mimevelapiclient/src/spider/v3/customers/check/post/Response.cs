/*
 * Result of StartCustomersCheck: a JSON array with one entry for each check started, as its
 * element class gives.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.check.post
{
    public class Response : List<CustomerCheckResponse>
    {
    }

    public class CustomerCheckResponse
    {
        public String customerReference { get; set; }
        public Int32 customerId { get; set; }
        public Int32 customerVersionId { get; set; }
        public Int32 checkId { get; set; }
        /// <summary>
        /// checkTime is 64-bit while the ids are 32-bit, so a time beyond Int32 range still fits.
        /// </summary>
        public Int64 checkTime { get; set; }
        public String riskState { get; set; }
    }
}
