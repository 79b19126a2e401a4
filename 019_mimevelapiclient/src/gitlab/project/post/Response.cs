/*
 * Reuses project.get.Response unchanged.
 */
namespace mimevel.apiclient.gitlab.project.post
{
    public class Response : apiclient.gitlab.project.get.Response
    {
    }
}
