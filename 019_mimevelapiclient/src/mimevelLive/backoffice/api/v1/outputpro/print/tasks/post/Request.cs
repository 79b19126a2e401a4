/*
 * Request body that creates a print task from a data id and a template id, with a limit and flags
 * for fill, PDF generation, archiving and printing.
 */
using System;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.post
{
    public class Request
    {
        public string dataId { get; set; }
        public string templateId { get; set; }
        public int limit { get; set; }
        public bool fill { get; set; }
        public bool generatePDFs { get; set; }
        public bool archive { get; set; }
        public bool print { get; set; }
        public DateTime archivePublishDate { get; set; }
    }
}
