/*
 * Holds a branch name and a ref. The @ prefix lets the keyword ref be a property name.
 */
namespace mimevel.apiclient.gitlab.branch.post
{
    public class Request
    {
        public string branch { get; set; }

        public string @ref { get; set; }
    }
}
