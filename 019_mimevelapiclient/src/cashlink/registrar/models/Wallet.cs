/*
 * Investor wallet with an id, a type and a list of addresses. The wallet read call returns lists
 * of these.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.cashlink.registrar.models
{
    public class Wallet
    {
        public string id { get; set; }
        public string type { get; set; }
        public List<Address> addresses { get; set; }
    }
}
