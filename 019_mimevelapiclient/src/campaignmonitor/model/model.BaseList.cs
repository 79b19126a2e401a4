/*
 * Paging and ordering header inherited by both subscriber list pages. It gives ordering, page
 * position, page size and record totals alongside the results.
 */
using Newtonsoft.Json;

namespace mimevel.apiclient.campaignmonitor.model
{
    public class BaseList
    {
        public string ResultsOrderedBy { get; set; }

        public string OrderDirection { get; set; }


        public int PageNumber { get; set; }

        public int PageSize { get; set; }
        public int RecordsOnThisPage { get; set; }
        public int TotalNumberOfRecords { get; set; }
        public int NumberOfPages { get; set; }
    }

}
