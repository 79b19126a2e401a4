/*
 * Attachment type with no members, used for the Attachments array of a smart email request.
 */
using Newtonsoft.Json;

namespace mimevel.apiclient.campaignmonitor.model
{
    public class Attachment
    {
    }
}
