/*
 * Extends the message shape with the method, URL, query string, content type and an InputStream
 * separate from the inherited Body; all are read-only.
 */
using System;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal interface IHttpRequest : IHttpMessage
    {
        string HttpMethod
        {
            get;
        }

        Uri Url
        {
            get;
        }

        System.Collections.Specialized.NameValueCollection QueryString
        {
            get;
        }

        string ContentType
        {
            get;
        }

        System.IO.Stream InputStream
        {
            get;
        }
    }
}
