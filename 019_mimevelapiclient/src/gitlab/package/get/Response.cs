/*
 * A package record from PackageSchema, plus an array of its versions.
 */
namespace mimevel.apiclient.gitlab.package.get
{
    public class Response : mimevel.apiclient.gitlab.package.model.PackageSchema
    {
        public mimevel.apiclient.gitlab.package.model.PackageVersion[] versions { get; set; }
    }
}
