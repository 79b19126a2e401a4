using OutputPro.Core.Serialization;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.Text.Json.Serialization;

namespace OutputPro.Core.Data
{
    /// <summary>
    /// Definition of a DataContainer.
    /// <para>
    /// A DataContainer can contain DetailDefinitions that represent individual SQL queries used to pull new data from the database in relation to
    /// their parent container. The mapping can be defined via ParentMapping (if the field names are identical).
    /// </para>
    /// </summary>
    [Serializable]
    public class DataContainerDefinition
    {
        public string Query { get; set; }

        public string Name { get; set; } = "";

        /// <summary>
        /// Lists back the dictionaries so XmlSerializer, which cannot handle dictionaries, can
        /// store them; JSON uses the dictionaries instead.
        /// </summary>
        [JsonIgnore]
        [XmlArray("ParentMappings")]
        [XmlArrayItem("Mapping")]
        public List<ParentMappingSerializableEntry> ParentMappingXml { get; set; } = new();

        [XmlIgnore]
        public Dictionary<string, string> ParentMapping
        {
            // An empty list reads as null, not as an empty dictionary. Duplicate OwnField entries
            // make ToDictionary throw.
            get =>
                ParentMappingXml.Count <= 0
                    ? null
                    : ParentMappingXml.ToDictionary(x => x.OwnField, x => x.ParentField);
            // Setting null clears the list.
            set => ParentMappingXml =
                value?.Select(x => new ParentMappingSerializableEntry
                    { OwnField = x.Key, ParentField = x.Value }).ToList() ?? new();
        }

        [JsonIgnore]
        [XmlArray("DetailDefinitions")]
        [XmlArrayItem("DetailDefinition")]
        public List<DataContainerDefinition> DetailDefinitionsXml { get; set; } = new();

        [XmlIgnore]
        public Dictionary<string, DataContainerDefinition> DetailDefinitions
        {
            // Keyed by Name; two details with the same name throw, and a null name throws as well.
            get =>
                DetailDefinitionsXml.Count <= 0
                    ? null
                    : DetailDefinitionsXml.ToDictionary(t => t.Name);
            set => DetailDefinitionsXml = value?.Values.ToList() ?? new();
        }

        public DataContainerDefinition(string name)
        {
            Name = name;
        }

        public DataContainerDefinition()
        {
        }

        public sealed class ParentMappingSerializableEntry
        {
            public string OwnField { get; set; } = "";
            public string ParentField { get; set; } = "";
        }
    }
}
