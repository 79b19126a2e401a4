/*
 * Result of GetViewRequest: the status text and an array of MetaData entries.
 */
namespace mimevel.apiclient.transparenzregister.document_request.api.document_request.status.get
{
    public class Response
    {
        #region Properties

        public string status { get; set; }
        public MetaData[] metadata { get; set; }

        #endregion



    }
}
