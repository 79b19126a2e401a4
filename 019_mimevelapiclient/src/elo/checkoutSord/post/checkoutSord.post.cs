/*
 * Shapes the checkoutSord call: the request names an object by string id plus two
 * getConstants-typed values, and the response wraps one Sord in Root.
 */
using mimevel.apiclient.elo.models;

namespace mimevel.apiclient.elo.checkoutSord.post
{
    class Request
    {
        public string objId { get; set; }
        public mimevel.apiclient.elo.getConstants.post.Response.BSetSordZ editInfoZ { get; set; }
        public mimevel.apiclient.elo.getConstants.post.Response.BSet lockZ { get; internal set; }
    }

    public class Response
    {
        public Root result { get; set; }

        public class Root
        {
            public Sord sord { get; set; }
        }
    }
}
