/*
 * Describes one npm version: its name, version, a string-to-string dependency map and dist data.
 */
using System.Collections.Generic;

namespace mimevel.apiclient.gitlab.package.model
{
    public class NPMVersionSchema
    {
        public string name { get; set; }
        public string version { get; set; }
        public Dictionary<string, string> dependencies { get; set; }
        public Dist dist { get; set; }
    }
}
