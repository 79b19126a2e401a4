/*
 * Risk metadata from GetCustomersMetadata, in the requested language, which falls back to "de"
 * when the caller passes none. It holds category and criterion definitions.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.spider.v3.customers.metadata.get
{
    public class Response
    {
        /// <summary>
        /// Both lists start empty, so a response that omits either array still gives an empty list.
        /// </summary>
        public List<RiskCategoryDefinition> riskCategoriesDefinition { get; set; } = new List<RiskCategoryDefinition>();
        public List<RiskCriterionDefinition> riskCriteriaDefinition { get; set; } = new List<RiskCriterionDefinition>();

    }

    public class RiskCategoryDefinition
    {
        public String key { get; set; }
        public Int32 priority { get; set; }
        public String label { get; set; }
        public String description { get; set; }
    }

    public class RiskCriterionDefinition
    {
        /// <summary>
        /// Risk entries in check and verification results carry criterionPath and categoryKey,
        /// which can be looked up against path and key here.
        /// </summary>
        public String path { get; set; }
        public String key { get; set; }
        public String label { get; set; }
        public String description { get; set; }
    }
}
