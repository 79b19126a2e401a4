using System;
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;

namespace mimevel.TinyS3Client
{
    /// <summary>
    /// The answer to an HttpRequest: a server response, or the failure that kept it from arriving.
    /// </summary>
    public interface IHttpResponse
    {
        int Status { get; }
        HttpContent Content { get; }
        HttpResponseHeaders ResponseHeader { get; }
        string AsString();
        byte[] AsBytes();
        Stream AsStream();
        /// <summary>Status and reason as text, for error messages.</summary>
        string GetErrorString();
    }

    public class HttpResponse : IHttpResponse
    {
        private readonly HttpResponseMessage message;

        public HttpResponse(HttpResponseMessage message)
        {
            this.message = message;
        }

        public int Status => (int)message.StatusCode;
        public HttpContent Content => message.Content;
        public HttpResponseHeaders ResponseHeader => message.Headers;
        public string AsString() => message.Content.ReadAsStringAsync().Result;
        public byte[] AsBytes() => message.Content.ReadAsByteArrayAsync().Result;
        public Stream AsStream() => message.Content.ReadAsStreamAsync().Result;
        public string GetErrorString() => Status + " " + message.ReasonPhrase;
    }

    /// <summary>
    /// A request that failed without a response (connection, timeout). It reports 503, so callers
    /// treat it as a passing unavailability of the service.
    /// </summary>
    public class ErrorHttpResponse : IHttpResponse
    {
        private readonly Exception exception;

        public ErrorHttpResponse(Exception exception)
        {
            this.exception = exception;
        }

        public Exception GetException() => exception;
        public int Status => 503;
        public HttpContent Content => null;
        public HttpResponseHeaders ResponseHeader => null;
        public string AsString() => exception.ToString();
        public byte[] AsBytes() => System.Text.Encoding.UTF8.GetBytes(AsString());
        public Stream AsStream() => new MemoryStream(AsBytes());
        public string GetErrorString() => exception.GetBaseException().Message;
    }

    public class TinyS3Exception : Exception
    {
        /// <summary>The error document the S3 server answered with, if any.</summary>
        public string S3ErrorXml { get; }

        public TinyS3Exception(string message, string s3ErrorXml) : this(message, s3ErrorXml, null)
        {
        }

        public TinyS3Exception(string message, Exception innerException) : this(message, null, innerException)
        {
        }

        public TinyS3Exception(string message, string s3ErrorXml, Exception innerException) : base(message, innerException)
        {
            S3ErrorXml = s3ErrorXml;
        }
    }
}
