/*
 * Update body, same fields as the create request.
 */
namespace mimevel.apiclient.unzer.webhook.put
{
    public class Request : post.Request
    {
        public Request() : base() { }
    }
}
