/*
 * Request type for an investment cancellation post. It declares no members.
 */
namespace mimevel.apiclient.cashlink.registrar.investments.cancellation.post
{
    public class Request
    {
    }
}
