/*
 * Callback part of a custody request: computed transaction settings, target url, headers and
 * transaction items.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.tangany.models
{
    public class Trigger
    {
        public ComputedConfig computedConfig { get; set; }
        public string url { get; set; }
        public Dictionary<string, string> headers { get; set; }
        public List<TransactionItem> body { get; set; }
    }
}
