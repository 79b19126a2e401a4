namespace mimevel.apiclient.gitlab.package.model
{
    /// <summary>
    /// A package of the project's package registry; created_at is kept as the raw string.
    /// </summary>
    public class PackageSchema
    {
        public int id { get; set; }
        public string name { get; set; }
        public string version { get; set; }
        public string package_type { get; set; }
        public string status { get; set; }
        public string created_at { get; set; }
        public Links _links { get; set; }
        public Tag[] tags { get; set; }
    }

    /// <summary>
    /// A tag set on a package version.
    /// </summary>
    public class Tag
    {
        public int id { get; set; }
        public int package_id { get; set; }
        public string name { get; set; }
        public string created_at { get; set; }
        public string updated_at { get; set; }
    }
}
