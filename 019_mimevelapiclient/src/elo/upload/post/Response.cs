/*
 * Upload response whose result holds a stream identifier string in a nested Stream.
 */
namespace mimevel.apiclient.elo.upload.post
{
    public class Response
    {
        public Stream result { get; set; }
        public class Stream
        {
            public string streamId { get; set; }
        }
    }
}
