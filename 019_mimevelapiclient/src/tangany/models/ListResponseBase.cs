/*
 * Paging fields shared by the wallet, customer and natural-person list responses.
 */
namespace mimevel.apiclient.tangany.models
{
    public abstract class ListResponseBase
    {
        public string nextPageToken { get; set; }
        public PageInfo pageInfo { get; set; }
    }
}
