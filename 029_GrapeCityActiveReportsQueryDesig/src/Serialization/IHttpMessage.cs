/*
 * Shared shape of an HTTP message: body stream, headers and a text encoding; only the encoding can
 * be replaced.
 */
using System.Collections.Specialized;
using System.Text;

namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal interface IHttpMessage
    {
        System.IO.Stream Body
        {
            get;
        }

        Encoding Encoding
        {
            get;
            set;
        }

        NameValueCollection Headers
        {
            get;
        }
    }
}
