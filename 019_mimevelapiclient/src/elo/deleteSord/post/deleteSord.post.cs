/*
 * Shapes the deleteSord call, which is answered by a bool. deleteoptions is created on
 * construction, so deleteFinally is false unless set; both ids are strings.
 */
namespace mimevel.apiclient.elo.deleteSord.post
{
    public class Request
    {
        public string parentId { get; set; }
        public string objId { get; set; }
        public DeleteOptions deleteoptions { get; set; } = new DeleteOptions();
        public mimevel.apiclient.elo.getConstants.post.Response.BSet unlockZ { get; set; }

        public class DeleteOptions
        {
            public bool deleteFinally;
        }
    }

    public class Response
    {
        public bool result { get; set; }
    }
}
