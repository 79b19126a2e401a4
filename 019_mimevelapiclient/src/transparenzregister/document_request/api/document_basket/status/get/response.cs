/*
 * Result of GetDocumentBasket: the basket's status text and download URLs for its documents.
 */
namespace mimevel.apiclient.transparenzregister.document_request.api.document_basket.status.get
{
    public class Response
    {
        #region Properties

        public string status { get; set; }
        public string[] documentDownloadUrls { get; set; }

        #endregion
    }
}
