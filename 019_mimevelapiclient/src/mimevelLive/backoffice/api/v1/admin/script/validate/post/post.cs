/*
 * Script validation result: a Valid flag plus a list of errors, each placed by file, line, column
 * and source text.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.admin.script.validate.post
{
    public class Response
    {
        public bool Valid { get; set; }
        /// <summary>
        /// Errors starts as an empty list, not null, so it can be iterated at once unless null is
        /// assigned later.
        /// </summary>
        public List<ErrorInformation> Errors { get; set; } = new List<ErrorInformation>();
    }

    public class ErrorInformation
    {
        public string Message { get; set; }
        public int Line { get; set; }
        public string CodeLine { get; set; }
        public int Column { get; set; }
        public string Filename { get; set; }
        public int ErrorNumber { get; set; }
    }
}
