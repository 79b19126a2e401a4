/*
 * Result of GetCustomersCheckResult: the check id and time, the ids of matches found, and risks
 * that each name a criterion path and a category key.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.result.get
{
    public class Response
    {
        public Int32 checkId { get; set; }
        public Int64 checkTime { get; set; }
        public List<Int32> matchIds { get; set; } = new();
        public List<Risk> risks { get; set; } = new();
    }
    public class Risk
    {
        public String criterionPath { get; set; }
        public String categoryKey { get; set; }
    }



}
