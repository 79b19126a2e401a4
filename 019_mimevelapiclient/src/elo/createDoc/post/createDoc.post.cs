/*
 * Shapes the createDoc call: an int parent id, a string mask id and a getConstants-typed value go
 * in, and one Sord comes back inside Root.
 */
using mimevel.apiclient.elo.models;

namespace mimevel.apiclient.elo.createDoc.post
{
    public class Request
    {
        public int parentId { get; set; }
        public string maskId { get; set; }
        public mimevel.apiclient.elo.getConstants.post.Response.BSetSordZ editInfoZ { get; set; }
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
