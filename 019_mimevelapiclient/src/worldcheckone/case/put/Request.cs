/*
 * Update body identical to the create request; it declares no members.
 */
namespace mimevel.apiclient.worldcheckone.@case.put
{
    public class Request : post.Request
    {
    }
}
