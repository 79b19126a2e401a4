/*
 * Holds the main document, the list of sub-documents and four boolean options of a template, and
 * converts them to and from XML with one shared static XmlSerializer. MainDocument and
 * SubDocuments start non-null, so a new instance serializes with both present.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace OutputPro.Core.Template
{
    public class TemplateSettings
    {
        public MainDocumentDefinition MainDocument { get; set; }= new MainDocumentDefinition();

        /// <summary>
        /// Each list entry is written as a SubDocument element.
        /// </summary>
        [XmlArrayItem("SubDocument")]
        public List<SubDocumentDefinition> SubDocuments { get; set; } = new List<SubDocumentDefinition>();

        public bool IgnoreStationaryForResult { get; set; }

        public bool IgnoreStationaryForArchive { get; set; }

        public bool UseParentDocStationary { get; set; }

        public bool IsHyphenationEnabled { get; set; }

        private static XmlSerializer _xmlSerializer = new XmlSerializer(typeof(TemplateSettings));

        public string ToXml()
        {
            using var stringWriter = new StringWriter();
            _xmlSerializer.Serialize(stringWriter, this);
            return stringWriter.ToString();
        }

        public static TemplateSettings FromXml(string xml)
        {
            // Null or empty input returns null instead of throwing. Malformed XML still throws
            // from Deserialize.
            if (string.IsNullOrEmpty(xml)) return null;
            using var stringReader = new StringReader(xml);
            return (TemplateSettings)_xmlSerializer.Deserialize(stringReader);
        }
    }
}
