/*
 * Result of UpdateRecipient: the full recipient record with nothing added.
 */
namespace mimevel.apiclient.rapidmail.recipients.patch;

public class Response : mimevel.apiclient.rapidmail.recipients.post.Response
{
}
