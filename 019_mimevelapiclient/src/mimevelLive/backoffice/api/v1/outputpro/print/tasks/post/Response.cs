/*
 * Data holders for the reply to creating a print task: task ids, status, counts and flags, then a
 * list of print containers. Each container holds its documents, a result document, archive
 * documents keyed by string and a set of display values.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.post
{
    public class Response
    {
        public string id { get; set; }
        public string templateId { get; set; }
        public string dataId { get; set; }
        public string status { get; set; }
        public int count { get; set; }
        public string fillStatus { get; set; }
        public bool isArchived { get; set; }
        public bool isPrinted { get; set; }
        /// <summary>
        /// Each container keeps its own isArchived and isPrinted flags, apart from the task-level
        /// ones.
        /// </summary>
        public List<PrintContainerResponse> printContainers { get; set; }
        public List<string> displayColumns { get; set; }
    }

    public class PrintContainerResponse
    {
        public PrintContainerResponse() { }

        public string name { get; set; }
        public List<Document> documents { get; set; }
        public ResultDocument result { get; set; }
        /// <summary>
        /// Archive documents are looked up by string key rather than kept in a list.
        /// </summary>
        public Dictionary<string, ArchiveDocument> archiveDocuments { get; set; }
        public bool isGenerated { get; set; }
        public bool isArchived { get; set; }
        public bool isPrinted { get; set; }
        public string errorMessage { get; set; }
        /// <summary>
        /// Values are untyped objects, so their runtime type depends on how the reply is
        /// deserialized.
        /// </summary>
        public Dictionary<string, Object> displayValues { get; set; }
    }

    public class Document
    {
        public string id { get; set; }
        public string displayName { get; set; }
        public string archiveName { get; set; }
        public string archiveReturnName { get; set; }
        public FileMetadata originalFile { get; set; }
        /// <summary>
        /// A document carries two FileMetadata entries, originalFile and file, and each has its own
        /// isChanged flag.
        /// </summary>
        public FileMetadata file { get; set; }
        public bool hasRtfSource { get; set; }
    }

    public class FileMetadata
    {
        public string name { get; set; }
        public string extension { get; set; }
        public string fullName { get; set; }
        /// <summary>
        /// Size and page count are nullable and may be absent.
        /// </summary>
        public long? size { get; set; }
        public int? pages { get; set; }
        public bool isChanged { get; set; }
    }

    public class ResultDocument
    {
        public string id { get; set; }
        /// <summary>
        /// parts is a list of strings; ArchiveDocument has the same four fields plus archiveName.
        /// </summary>
        public List<string> parts { get; set; }
        public FileMetadata file { get; set; }
        public string displayName { get; set; }
    }

    public class ArchiveDocument
    {
        public string id { get; set; }
        public List<string> parts { get; set; }
        public FileMetadata file { get; set; }
        public string displayName { get; set; }
        public string archiveName { get; set; }
    }
}
