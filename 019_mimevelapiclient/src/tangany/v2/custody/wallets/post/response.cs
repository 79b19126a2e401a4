/*
 * Empty response type for wallet creation; CreateWallet returns AsynchronResponse instead.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.custody.wallets.post
{
    public class Response
    {}
}
