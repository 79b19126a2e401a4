using OutputPro.Core.Serialization;
using System;
using System.IO;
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
    public class SnapshotDefinition : DataContainerDefinition
    {
        /// <summary>
        /// New snapshots get the root container name "all".
        /// </summary>
        public SnapshotDefinition() : base(DefaultRootContainerName)
        {
        }

        // Settings
        public SnapshotSettings Settings
        {
            get => _settings;
            // Null is replaced, so Settings is never null.
            set => _settings = value ?? new SnapshotSettings();
        }

        private SnapshotSettings _settings = new SnapshotSettings();

        // Serialization
        public string ToXml()
        {
            using var stringWriter = new StringWriter();
            _xmlSerializer.Serialize(stringWriter, this);
            return stringWriter.ToString();
        }

        public static SnapshotDefinition FromXml(string xml)
        {
            if (string.IsNullOrEmpty(xml)) return null;
            using var stringReader = new StringReader(xml);
            return (SnapshotDefinition)_xmlSerializer.Deserialize(stringReader);
        }

        /// <summary>
        /// Built once for this type. It is initialized before ToXml or FromXml can run.
        /// </summary>
        private static XmlSerializer _xmlSerializer = new XmlSerializer(typeof(SnapshotDefinition));

        public const string DefaultRootContainerName = "all";
    }

    public class SnapshotSettings
    {
        public string RecipientIdField { get; set; }
        public string RecipientOwnerField { get; set; }
        public string RecipientTableField { get; set; }
        public string RecipientAddressIdField { get; set; }
        public string DisplayColumns { get; set; }
    }
}
