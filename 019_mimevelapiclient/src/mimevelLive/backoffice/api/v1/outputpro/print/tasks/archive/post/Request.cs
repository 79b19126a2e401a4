/*
 * Request body for archiving print tasks, with an optional publish date.
 */
using System;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.archive.post
{
    public class Request
    {
        public DateTime? archivePublishDate { get; set; }
    }
}
