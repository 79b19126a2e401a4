/*
 * A DocumentDefinition that also records a ReportId, which can be set through the constructor or
 * the property.
 */
namespace OutputPro.Core.Template
{
    public class SubDocumentDefinition : DocumentDefinition
    {
        public string ReportId { get; set; }

        public SubDocumentDefinition()
        {
        }

        public SubDocumentDefinition(string reportID)
        {
            ReportId = reportID;
        }
    }
}
