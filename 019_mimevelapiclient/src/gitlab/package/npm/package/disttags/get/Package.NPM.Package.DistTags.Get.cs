/*
 * Response type holding one settable string, latest, the same shape as DistTagsSchema.
 */
using mimevel;
using mimevel.interfaces;

//analysis disable once CheckNamespace
namespace mimevel.apiclient.gitlab.package.npm.package.disttags.@get
{
    public class Response
    {
        public string latest { get; set; }
    }
}
