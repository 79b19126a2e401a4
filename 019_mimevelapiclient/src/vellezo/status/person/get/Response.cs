/*
 * Person status reply; its status maps onto VellezoClient.ImportStatusCode values.
 */
namespace mimevel.apiclient.vellezo.status.person.get
{
    public class Response
    {
        public VellezoClient.ImportStatusCode status { get; set; }
    }
}
