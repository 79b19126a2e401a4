/*
 * Holds a project as read from the API's JSON answer, each property matching its JSON key as it
 * stands.
 */
namespace mimevel.apiclient.gitlab.project.get
{
    /// <summary>
    /// A project as the API returns it.
    /// </summary>
    public class Response
    {
        /// <summary>
        /// An id left out of the answer reads as 0, not null.
        /// </summary>
        public int id { get; set; }
        public string name { get; set; }
        public string path { get; set; }
        public string path_with_namespace { get; set; }
        public string description { get; set; }
        public string default_branch { get; set; }
        public string web_url { get; set; }
        /// <summary>
        /// Nested objects stay null when the answer leaves them out.
        /// </summary>
        public Permissions permissions { get; set; }
        public License license { get; set; }
        public SharedWithGroup[] shared_with_groups { get; set; }
        public ContainerExpirationPolicy container_expiration_policy { get; set; }
    }
}
