using System;

namespace mimevel.apiclient.transparenzregister.document_request.api.document_request.post
{
    public class Request
    {
        /// <summary>
        ///  A view request contains a time range with two possible start points
        /// </summary>
        public Request(string ekrn, string outputFormat, DateTime? sartDate, DateTime? endDate)
        {
            this.ekrn = ekrn;
            this.outputFormat = outputFormat;
            // Both dates may be null and are handed to TimeRange unchecked, in start, end order.
            this.timeRange = new TimeRange(sartDate, endDate);
        }

        #region Properties

        public string ekrn { get; set; }
        public string outputFormat { get; set; }
        public TimeRange timeRange { get; set; }

        #endregion
    }

    /// <summary>
    /// The period a view request covers; either end may stay null.
    /// </summary>
    public class TimeRange
    {
        public TimeRange(DateTime? startDate, DateTime? endDate)
        {
            this.startDate = startDate;
            this.endDate = endDate;
        }

        public DateTime? startDate { get; set; }
        public DateTime? endDate { get; set; }
    }
}
