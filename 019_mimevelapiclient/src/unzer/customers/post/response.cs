/*
 * Post response reuses the whole request shape by inheriting Request unchanged.
 */
namespace mimevel.apiclient.unzer.customers.post
{
    public class Response : Request
    {

        public Response() : base() { }

    }
}
