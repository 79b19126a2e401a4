/*
 * Result counts for one page of a list response.
 */
namespace mimevel.apiclient.tangany.models
{
    public class PageInfo
    {
        public int totalResults { get; set; }
        public int resultsPerPage { get; set; }
    }
}
