/*
 * Holds the settings of one document: flags, an optional detail table name, and script text to run
 * before and after it. DocumentUtils lets script code stop the current document or container by
 * throwing the matching skip exception.
 */
namespace OutputPro.Core.Template
{
    public class DocumentDefinition
    {
        public virtual string Id { get; set; }

        // Flags
        public bool Exclude { get; set; }
        public bool NoArchiveEntry { get; set; }
        public bool StartNewArchiveEntry { get; set; }
        public bool SeparateArchiveEntry { get; set; }
        public bool Publish { get; set; }
        public bool PublishReturned { get; set; }
        public bool SkipTOC { get; set; }

        // Details
        public string DetailTable { get; set; }

        public bool ContinueDetailDocument { get; set; }

        // Script
        public string CodeBefore { get; set; }

        public string CodeAfter { get; set; }
    }

    public static class DocumentUtils
    {
        /// <summary>
        /// Always throws, so no code after this call runs.
        /// </summary>
        public static void SkipDocument()
        {
            throw new Exceptions.SkipDocumentException();
        }

        public static void SkipContainer()
        {
            throw new Exceptions.SkipContainerException();
        }
    }
}
