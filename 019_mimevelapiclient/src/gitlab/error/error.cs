/*
 * Holds the single message string of an error reply.
 */
namespace mimevel.apiclient.gitlab.error
{
    public class Error
    {
        public string message { get; set; }
    }
}
