/*
 * Shape of each status result; every field is inherited from models.Status.
 */
namespace mimevel.apiclient.next.status.get
{
    public class Request
    {
    }

    public class Response : models.Status
    {
        public Response()
        {

        }
    }
}
