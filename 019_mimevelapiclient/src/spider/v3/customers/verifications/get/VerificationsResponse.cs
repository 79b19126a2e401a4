/*
 * Result of GetCustomersVerificationResult, which asks for detailed output by default. It holds
 * the verification and check ids and times, the rated matches and the risks.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.verifications.get
{
    public class Response
    {
        public Int32 checkVerificationId { get; set; }
        public Int64 checkVerificationTime { get; set; }
        public Int32 checkId { get; set; }
        public Int64 checkTime { get; set; }
        public List<VerifiedMatch> verifiedMatches { get; set; } = new();
        public List<Risk> risks { get; set; } = new();
    }


    public class VerifiedMatch
    {
        /// <summary>
        /// Refers to a match, such as those listed in matchIds of a check result.
        /// </summary>
        public Int32 matchId { get; set; }
        public String rating { get; set; }
        public String comment { get; set; }

    }

    /// <summary>
    /// A separate Risk class from the one in result.get with the same two fields, so the two types
    /// can't be assigned to each other.
    /// </summary>
    public class Risk
    {
        public String criterionPath { get; set; }
        public String categoryKey { get; set; }

    }
}
