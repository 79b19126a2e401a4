/*
 * Holds an npm package's name, its versions keyed by string, and its dist tags.
 */
using System.Collections.Generic;
using mimevel.apiclient.gitlab.package.model;

namespace mimevel.apiclient.gitlab.package.npm.get
{
    public class Response
    {
        public string name { get; set; }
        public Dictionary<string,NPMVersionSchema> versions { get; set; }

        /// <summary>
        /// The JSON key dist-tags has a hyphen, so JsonProperty maps it to distTags.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("dist-tags")]
        public Dictionary<string, string> distTags { get; set; }

    }
}
