/*
 * Page of GetWallets results: the ListResponseBase paging fields plus the wallet entries, with
 * nextPageToken as a string like GetWallets' pageToken.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;
using mimevel.apiclient.tangany.v2.custody.wallets.models;

namespace mimevel.apiclient.tangany.v2.custody.wallets.list
{
    public class Response : ListResponseBase
    {
        public List<WalletListItem> items { get; set; }
    }
}
