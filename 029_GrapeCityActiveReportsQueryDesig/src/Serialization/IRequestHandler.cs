/*
 * One method that takes a RequestContext and returns a bool.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Collections.Concurrent;
    using System.ComponentModel.Design;

    internal interface IRequestHandler
    {
        bool ProcessRequest(RequestContext context);
    }
}
