/*
 * Wraps XmlSerializer to turn invoice XML streams into generated CII or UBL object graphs. A
 * nested helper reads a file stream as text or loads a stream into an XmlDocument.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using mimevel.einvoice.cii;

namespace mimevel.einvoice
{
    public class EInvoiceXMLSerializer
    {
        /// <summary>
        /// Reads the embedded XML file which was extracted from the PDF.
        /// </summary>
        /// <param name="xmlStream">The XML stream.</param>
        /// <param name="namespaceUri">The namespace URI.</param>

        public T DeserializeXmlToCrossIndustryInvoice<T>(Stream xmlStream, string namespaceUri) where T : class
        {
            XmlSerializer serializer = new XmlSerializer(typeof(T), namespaceUri);
            return (T)serializer.Deserialize(xmlStream);
        }
        /// <summary>
        /// Always binds T to the UBL Invoice-2 namespace.
        /// </summary>
        public T DeserializeXmlToUBLInvoice<T>(Stream xmlStream) where T : class
        {
            string namespaceUri = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2";
            XmlSerializer serializer = new XmlSerializer(typeof(T), namespaceUri);
            return (T)serializer.Deserialize(xmlStream);
        }

        /// <summary>
        /// Returns null for a null stream; otherwise deserializes the stream as a CII
        /// CrossIndustryInvoice.
        /// </summary>
        public object? Deserialize(Stream xmlStream)
        {
            string namespaceUri = "urn:un:unece:uncefact:data:standard:CrossIndustryInvoice:100";
            if (xmlStream != null)
            {
                return DeserializeXmlToCrossIndustryInvoice<cii.Invoice.CrossIndustryInvoice>(xmlStream, namespaceUri);
            }
            return null;
        }




        public class XmlFileProcessor
        {
            public string ProcessFileStream(FileStream fileStream)
            {
                // Disposing the reader also closes the passed FileStream, so the caller cannot
                // reuse it afterwards.
                using (StreamReader reader = new StreamReader(fileStream))
                {
                    return reader.ReadToEnd(); // Lese den Inhalt des Streams als Text
                }
            }


            public XmlDocument LoadXmlAsDom(Stream fileStream)
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, external DTDs or entities that the document references are not
                // fetched.
                doc.XmlResolver = null;
                doc.Load(fileStream); // Lade die XML-Datei in ein XmlDocument-Objekt
                return doc;
            }



        }





    }

}
