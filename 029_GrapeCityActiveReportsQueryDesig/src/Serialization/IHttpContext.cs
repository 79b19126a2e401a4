/*
 * Pairs an IHttpRequest with an HttpResponse as read-only properties.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal interface IHttpContext
    {
        IHttpRequest Request
        {
            get;
        }

        HttpResponse Response
        {
            get;
        }
    }
}
