/*
 * Holds a package's distribution data: signatures, checksums, sizes and the tarball.
 */
namespace mimevel.apiclient.gitlab.package.model
{
    public class Dist
    {
        /// <summary>
        /// The JSON key npm-signature has a hyphen, which is not valid in a C# name, so
        /// JsonProperty maps it here.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("npm-signature")]
        public string npmSignature { get; set; }

        public mimevel.apiclient.mimevelSign.model.Signatures[] signatures { get; set; }

        /// <summary>
        /// fileCount and unpackedSize are int?, so they can be null.
        /// </summary>
        public int? fileCount { get; set; }

        public string integrity { get; set; }
        public string shasum { get; set; }

        public int? unpackedSize { get; set; }
        public string tarball { get; set; }
    }
}
