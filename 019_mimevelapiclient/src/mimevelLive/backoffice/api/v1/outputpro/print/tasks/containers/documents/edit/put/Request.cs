/*
 * Request body that carries new RTF content for a print task document.
 */
namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.outputpro.print.tasks.containers.documents.edit.put
{
    public class Request
    {
        public string rtfContent { get; set; }
    }
}
