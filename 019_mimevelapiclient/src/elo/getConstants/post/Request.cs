/*
 * Declares a request type with no properties, so it carries no data.
 */
namespace mimevel.apiclient.elo.getConstants.post
{
    public class Request
    {
    }
}
