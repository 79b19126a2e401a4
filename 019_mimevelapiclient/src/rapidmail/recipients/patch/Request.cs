/*
 * Reuses every recipient record field of the post response and adds none.
 */
namespace mimevel.apiclient.rapidmail.recipients.patch;

public class Request : mimevel.apiclient.rapidmail.recipients.post.Response
{
}
