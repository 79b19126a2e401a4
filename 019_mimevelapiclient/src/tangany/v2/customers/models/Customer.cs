using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

using Newtonsoft.Json;
using mimevel.apiclient.tangany.models;

namespace mimevel.apiclient.tangany.v2.customers.models
{
    /// <summary>
    /// Adds free-form string attributes to the shared customer fields.
    /// </summary>
    public class Customer : CustomerBase
    {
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
    }
}
