/*
 * One version entry of a package: an id, version text, a creation string and tags.
 */
namespace mimevel.apiclient.gitlab.package.model
{
    public class PackageVersion
    {
        public int id { get; set; }
        public string version { get; set; }
        public string created_at { get; set; }
        public Tag[] tags { get; set; }
    }

}
