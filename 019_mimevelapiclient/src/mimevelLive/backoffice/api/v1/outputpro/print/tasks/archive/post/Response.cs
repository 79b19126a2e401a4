/*
 * Data holders for the reply to archiving a print task: the task id, a total count, the queued
 * action and a snapshot of processing progress.
 */
using System;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.archive.post
{
    public class Response
    {
        public string printTaskId { get; set; }
        public int totalCount { get; set; }
        public ProcessingQueueActions queuedActions { get; set; }
        public ProcessingInfoResponse processingInfo { get; set; }
    }

    public class ProcessingInfoResponse
    {
        public ProcessingInfoResponse() { }

        public ProcessingQueueActions action { get; set; }
        public DateTime startTime { get; set; }
        /// <summary>
        /// Nullable, unlike startTime, so a reply can carry no end time.
        /// </summary>
        public DateTime? endTime { get; set; }
        public int runtime { get; set; }
        public int totalCount { get; set; }
        public int processedCount { get; set; }
        public int progress { get; set; }
    }
}
