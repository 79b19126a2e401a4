/*
 * Validate returns this empty body, while Upload reads the Location header instead.
 */
namespace mimevel.apiclient.next.upload.post
{
    class Request
    {
    }

    public class Response
    {
        public Response()
        {
        }
    }
}
