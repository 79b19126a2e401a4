/*
 * Transaction settings inside a request trigger. Amounts such as gasLimit, value and the fee caps
 * stay strings, while nonce and transactionType must fit in an int.
 */
using System.Net.Http;
using System.Net.Http.Headers;
using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.models
{
    public class ComputedConfig
    {
        public string from { get; set; }
        public string to { get; set; }
        public int nonce { get; set; }
        public int transactionType { get; set; }
        public string gasLimit { get; set; }
        public string value { get; set; }
        public string data { get; set; }
        public string maxFeePerGas { get; set; }
        public string maxPriorityFeePerGas { get; set; }
    }
}
