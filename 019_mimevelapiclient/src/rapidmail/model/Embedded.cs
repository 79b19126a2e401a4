/*
 * Carries the recipient record array that list responses expose through _embedded.
 */
using mimevel.apiclient.rapidmail.recipients.get;

namespace mimevel.apiclient.rapidmail.model;
public class Embedded
{
    public Response[] recipients { get; set; }
}
