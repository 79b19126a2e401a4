/*
 * Update body, identical to the create request it inherits.
 */
namespace mimevel.apiclient.unzer.customers.put
{
    public class Request : post.Request
    {

        public Request() : base() { }
    }
}
