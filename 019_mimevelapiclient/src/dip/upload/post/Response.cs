/*
 * Reply type with no fields, so deserializing into it keeps nothing.
 */
namespace mimevel.apiclient.dip.upload.post
{
    public class Response
    {
        public Response() { }
    }
}
