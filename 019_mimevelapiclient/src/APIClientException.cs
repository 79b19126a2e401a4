/*
 * Exception for failed API calls that can carry the HTTP status code and the response body as raw
 * bytes and as text, all read-only.
 */
using System;

namespace mimevel.apiclient
{
    public class APIClientException : Exception
    {
        private int? statusCode;
        private byte[] responseData;
        private string response;

        public APIClientException(string strMessage) : base(strMessage)
        {
        }

        public APIClientException(string strMessage, Exception oInnerException) : base(strMessage, oInnerException)
        {
        }

        /// <summary>
        /// Only this constructor sets status and response; the others leave all three null.
        /// </summary>
        public APIClientException(string strMessage, Exception oInnerException, int? nStatusCode, byte[] arrResponse, string strResponse) : base(strMessage, oInnerException)
        {
            this.statusCode = nStatusCode;
            this.responseData = arrResponse;
            this.response = strResponse;
        }

        public int? StatusCode => this.statusCode;
        public byte[] ResponseData => this.responseData;
        public string Response => this.response;
    }
}
