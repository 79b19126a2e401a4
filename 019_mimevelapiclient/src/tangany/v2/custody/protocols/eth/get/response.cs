/*
 * Result of GetEthWallet. balance and nonce are strings, so values keep their exact text without
 * numeric conversion.
 */
using System.Net.Http;
using System.Net.Http.Headers;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.custody.protocols.eth.get
{
    public class Response
    {
        
        public string address { get; set; }
        public string balance { get; set; }
        public string currency { get; set; }
        public string nonce { get; set; }
    }        
}
