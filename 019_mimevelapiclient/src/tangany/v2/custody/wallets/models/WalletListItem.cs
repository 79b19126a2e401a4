/*
 * One entry of the wallet list: the wallet name and whether it is purged.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;

namespace mimevel.apiclient.tangany.v2.custody.wallets.models
{
    public class WalletListItem
    {
        public string wallet { get; set; }
        public bool isPurged { get; set; }
    }
}
