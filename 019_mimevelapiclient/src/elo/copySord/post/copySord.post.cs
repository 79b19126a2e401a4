/*
 * Shapes the copySord call: two string ids and a getConstants-typed value go in, and a single int
 * comes back.
 */
namespace mimevel.apiclient.elo.copySord.post
{
    public class Request
    {
        public string newParentId { get; set; }
        public string objId { get; set; }
        public mimevel.apiclient.elo.getConstants.post.Response.BSet copySordZ { get; set; }
    }

    public class Response
    {
        public int result { get; set; }
    }
}
