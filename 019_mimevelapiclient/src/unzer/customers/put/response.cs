/*
 * Update result, same shape as the create response it inherits.
 */
namespace mimevel.apiclient.unzer.customers.put
{
    public class Response : post.Response
    {

        public Response() : base() { }
    }
}
