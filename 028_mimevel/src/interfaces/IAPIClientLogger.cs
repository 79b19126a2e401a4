/*
 * Contract for recording API calls: URL, payload, response code and body, elapsed time, request
 * headers and response headers. LogRequest also takes a relation object, a caller name and a
 * spooler id, which TraceRequest lacks.
 */
using System.Collections.Generic;
using mimevel.apiclient;

namespace mimevel.interfaces
{
    using Microsoft.Extensions.Logging;

    public interface IAPIClientLogger
    {
        /// <param name="oHeaders">We pass this as collection so that Anonymization is applied!</param>
        void LogRequest(LogLevel oTraceLevel, object oRelation, string strRequestURL, string strPayload, int? nResponseCode, string strResponse, string strCaller, string strMethod, IEnumerable<LogHeader> oHeaders = null, string strSpoolerID = null, double nRequestTime = 0, Dictionary<string, string> dictResponseHeader = null);

        void TraceRequest(LogLevel oTraceLevel, string strRequestURL, string strPayload, int? nResponseCode, string strResponse, string strMethod, IEnumerable<LogHeader> oHeaders = null, double nRequestTime = 0, Dictionary<string, string> dictResponseHeader = null);
        /// <summary>
        /// Its result is an IInterfaceRelation, so it can be passed as the object-typed oRelation
        /// argument of LogRequest.
        /// </summary>
        IInterfaceRelation GetDummyRelationForLogging<T>(IAPIClient oAPIClient) where T : IInterfaceRelation;
    }

}
