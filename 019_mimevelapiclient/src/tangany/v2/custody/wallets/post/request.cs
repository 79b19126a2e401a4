using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace mimevel.apiclient.tangany.v2.custody.wallets.post
{
    /// <summary>
    /// Body for wallet creation. securityLevel defaults to 1 whenever the caller does not set it.
    /// The reply carries only a requestId, which GetRequest can look up later.
    /// </summary>
    public class Request
    {
        public string wallet {  get; set; }

        /// <summary>
        /// This is standard C-Level 1(0), change to >= 2 means, that a user has to accept the creation and you will get a requestId for callback confirmation
        /// running on https://encryptionmanager.tangany.com and https://encryptionmanager.uat.tangany.com
        /// </summary>
        public int securityLevel { get; set; } = 1;

        /// <summary>
        /// Additional attributes are passed onto triggers defined in the relation.
        /// When notified on a transaction callback, the defined JSON body is interpolated, so you can add custom data by using placeholders.
        ///  Those placeholders will be filled up using additionalAttributes of the given customer.
        ///  For instance you can define a trigger body payload with interpolation "{ \"foo\": \"{{foo}}\" }" and additionalAttributes: { foo = "bar" }, those values are interpolated to "{ \"foo\": \"bar\" }".
        ///  The additionalAttributes property represents a flat list of custom properties which are passed on in sent requests. The values within the dictionary must be strings.
        ///
        /// Additional attributes defined on this level are overwritten by additional attributes defined on the given relation.
        /// </summary>
        public Dictionary<string, string> additionalAttributes { get; set; }
        /// <summary>
        /// Optional link from the new wallet to a customer.
        /// </summary>
        public string customerId { get; set; }
    }
}
