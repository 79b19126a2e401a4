/*
 * Data holders for the queries GET reply. Every list and the snapshot definition start as empty
 * instances, so a field missing from the reply stays empty rather than null.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.queries.@get
{
    public class Response
    {
        public List<Queries> queries { get; set; } = new List<Queries>();
    }

    public class Queries
    {
        public string id { get; set; }
        public string name { get; set; }
        public string query { get; set; }
        public List<string> moduleIds { get; set; } = new List<string>();
        public DataContainerTemplate snapshotDefinition { get; set; } = new DataContainerTemplate();
        public List<Input> inputs { get; set; } = new List<Input>();
    }

    public class DataContainerTemplate
    {
        public string name { get; set; }
        public string query { get; set; }
        /// <summary>
        /// A template nests child templates by detail name, and parentMapping is a string-to-string
        /// map; unlike those in Queries, these fields start null.
        /// </summary>
        public Dictionary<string, DataContainerTemplate> detailDefinitions { get; set; }
        public Dictionary<string, string> parentMapping { get; set; }
    }

    public class Input
    {
        public string id { get; set; }
        public string type { get; set; }
        public int valueType { get; set; }
        public string label { get; set; }
        public string list { get; set; }
        public string defaultValue { get; set; }
    }
}
