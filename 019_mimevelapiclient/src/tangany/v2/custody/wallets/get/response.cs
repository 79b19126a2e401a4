/*
 * Result of GetWallet. The DateTime fields are not nullable, so a time missing from the JSON, such
 * as deleted on a live wallet, comes back as DateTime.MinValue. additionalAttributes holds string
 * pairs only.
 */
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.custody.wallets.get
{
    public class Response
    {        
        public bool isDeleted { get; set; }
        public string wallet { get; set; }
        public string version { get; set; }
        public DateTime created { get; set; }
        public DateTime updated { get; set; }
        public DateTime deleted { get; set; }
        public int securityLevel { get; set; }
        public Dictionary<string,string> additionalAttributes { get; set; }
    }        
}
