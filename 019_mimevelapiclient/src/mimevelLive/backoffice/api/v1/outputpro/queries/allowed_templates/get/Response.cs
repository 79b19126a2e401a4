/*
 * Data holders for the allowed-templates GET reply: each template has an id, a name, its settings
 * and the queries linked to it. Settings hold boolean switches, display and log-level strings,
 * category names, the codeBefore and codeAfter strings, and one main document plus a list of
 * sub-documents.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.allowed_templates.@get
{
    public class Response
    {
        public List<Templates> templates { get; set; }
    }

    /// <summary>
    /// Each instance describes one template, despite the plural class name.
    /// </summary>
    public class Templates
    {
        public string id { get; set; }
        public string name { get; set; }
        public Settings settings { get; set; }
        public List<LinkedQueries> linkedQueries { get; set; }
    }

    public class Settings
    {
        public bool readOnly { get; set; }
        public bool hidden { get; set; }
        public bool protectedProperties { get; set; }
        public bool listFormat { get; set; }
        public bool translate { get; set; }
        public bool designerForm { get; set; }
        public bool allowCampaign { get; set; }
        public bool convertToPDF { get; set; }
        /// <summary>
        /// logLevel is a free string, not an enum, so whatever value the reply holds is kept.
        /// </summary>
        public string logLevel { get; set; }
        public string displayName { get; set; }
        public List<string> categories { get; set; }
        public string codeBefore { get; set; }
        public string codeAfter { get; set; }
        public bool ignoreStationaryForResult { get; set; }
        public bool ignoreStationaryForArchive { get; set; }
        public bool useParentDocStationary { get; set; }
        /// <summary>
        /// MainDocument and SubDocuments have identical fields but are separate classes, so a
        /// change to one is not picked up by the other.
        /// </summary>
        public MainDocument mainDocument { get; set; }
        public List<SubDocuments> subDocuments { get; set; }
    }

    public class MainDocument
    {
        public string reportId { get; set; }
        public string id { get; set; }
        public bool exclude { get; set; }
        public bool noArchiveEntry { get; set; }
        public bool startNewArchiveEntry { get; set; }
        public bool publish { get; set; }
        public bool publishReturned { get; set; }
        public bool skipTOC { get; set; }
        public string detailTable { get; set; }
        public bool continueDetailDocument { get; set; }
        /// <summary>
        /// Each document entry carries its own code string, alongside the template-level codeBefore
        /// and codeAfter.
        /// </summary>
        public string code { get; set; }
    }

    public class SubDocuments
    {
        public string reportId { get; set; }
        public string id { get; set; }
        public bool exclude { get; set; }
        public bool noArchiveEntry { get; set; }
        public bool startNewArchiveEntry { get; set; }
        public bool publish { get; set; }
        public bool publishReturned { get; set; }
        public bool skipTOC { get; set; }
        public string detailTable { get; set; }
        public bool continueDetailDocument { get; set; }
        public string code { get; set; }
    }

    public class LinkedQueries
    {
        /// <summary>
        /// Only the query id and name are kept for each linked query.
        /// </summary>
        public string queryId { get; set; }
        public string name { get; set; }
    }
}
