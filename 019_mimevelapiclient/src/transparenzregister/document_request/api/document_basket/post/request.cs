/*
 * Body that CreateDocumentOrder posts: a request number and the document ids to order. Both are
 * set by the single constructor, and since there is no parameterless one, callers must supply
 * both.
 */
using System.Linq;

namespace mimevel.apiclient.transparenzregister.document_request.api.document_basket.post
{
    public class Request
    {
        #region Properties


        /// <summary>
        /// ID received from create document request service
        /// </summary>
        public long documentRequestNumber { get; set; }
        public long[] documentIds { get; set; }
        #endregion



        public Request(long documentRequestNumber, long[] documentIds)
        {
            this.documentRequestNumber = documentRequestNumber;
            this.documentIds = documentIds;
        }
    }
}
