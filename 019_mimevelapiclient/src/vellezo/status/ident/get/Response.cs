/*
 * Ident status reply; its status maps onto VellezoClient.ImportStatusCode values.
 */
namespace mimevel.apiclient.vellezo.status.ident.get
{
    public class Response
    {
        public VellezoClient.ImportStatusCode status { get; set; }
    }
}
