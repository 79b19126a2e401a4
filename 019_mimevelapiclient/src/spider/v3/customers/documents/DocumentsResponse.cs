/*
 * Holds the shapes used by the document calls. DocumentVersion and DocumentVersionPart are what
 * the version and part lookups return. The locator classes name a document version by customer
 * reference, document and version.
 */
using System;

namespace mimevel.apiclient.spider.v3.customers.documents
{
    public class DocumentVersion
    {
        public String name { get; set; }
        public String state { get; set; }
        public Int32 creationTime { get; set; }
        public Int32 modificationTime { get; set; }
    }

    public class DocumentVersionLocator
    {
        public String reference { get; set; }
        public String document { get; set; }
        public String version { get; set; }
    }

    public class DocumentVersionPart
    {
        public String name { get; set; }
        public Int32 creationTime { get; set; }
        public Int32 modificationTime { get; set; }
        public String label { get; set; }
        public String fileName { get; set; }
        public String contentType { get; set; }
    }

    /// <summary>
    /// Adds part to the version locator, so it holds all four path values that
    /// GetCustomersDocumentsPart takes: reference, name, docVersion and part.
    /// </summary>
    public class DocumentVersionPartLocator : DocumentVersionLocator
    {
        public String part { get; set; }
    }
}
