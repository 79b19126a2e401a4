/*
 * Data holders for the print task list GET reply, each task naming its template, its data and its
 * status.
 */
using System;
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.@get
{
    public class Response
    {
        public List<PrintTask> printTasks { get; set; }
    }

    public class PrintTask
    {
        public string id { get; set; }
        public string templateId { get; set; }
        public string dataId { get; set; }
        public string status { get; set; }
        /// <summary>
        /// Null when no start date is given.
        /// </summary>
        public DateTime? startDate { get; set; }
    }
}
