/*
 * Result of CreateRecipient: the full recipient record with nothing added.
 */
namespace mimevel.apiclient.rapidmail.recipients.post;

public class Response : mimevel.apiclient.rapidmail.recipients.get.Response
{
}
