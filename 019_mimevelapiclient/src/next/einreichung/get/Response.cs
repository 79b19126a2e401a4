/*
 * Shape of each einreichung GET result; every field is inherited from models.Einreichung.
 */
using mimevel.apiclient.next.models;

namespace mimevel.apiclient.next.einreichung.get
{
    public class Request
    {
    }

    public class Response : models.Einreichung
    {
        public Response()
        {

        }
    }
}
