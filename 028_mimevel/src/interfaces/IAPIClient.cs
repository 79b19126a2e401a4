using System.Collections.Generic;
using System.Net;
using System.Text;

namespace mimevel.interfaces
{
    using mimevel.apiclient;

    /// <summary>
    /// Contract each partner integration implements: identity, encoding, logging and the
    /// per-request hooks for auth, headers and signing.
    /// </summary>
    public interface IAPIClient
    {
        string InterfaceName { get; }
        string PartnerName { get; }
        string URL { get; }
        Encoding Encoding { get; }
        IAPIClientLogger LogProvider { get; }
        /// <summary>
        /// Adds credentials to an outgoing request; CheckAndRenewAuth should run first so the
        /// credentials are current.
        /// </summary>
        void AddAuthToRequest(WebRequest oRequest);

        /// <summary>
        /// Fills both collections; colLogHeaders carries the same headers with a log level so
        /// secrets can be masked in logs.
        /// </summary>
        void AddHeadersToRequest(Dictionary<string, string> colHeaders, List<LogHeader> colLogHeaders);

        void CheckAndRenewAuth();

        //Used when Message Digest is necessary and if the client uses Streaming for Requests - better to compute it before Sending!
        void SignRequest(WebRequest oRequest, byte[] arrPayload);

        //Perform Adjustements (SOAP Actions and such (or no-ops for standard HTTP)
        void ManipulateRequest(WebRequest oRequest);

        /// <summary>
        /// Takes a API Path including parameter tokens, replaces them and returns a BasePath as string
        /// </summary>
        /// <param name="strBasePath">e.g. /api/v2/companies/{token}/vehicles/{vehicle_id}</param>
        /// <returns>I.e: /api/v2/companies/4a42c074-8d88-4f7e-9a74-eac18c65ed9d/vehicles/33646f4c-3077-4310-9a85-ad0def85cc8b</returns>
        string ReplacePathParameters(string strBasePath);

        /// <summary>
        /// Lets callers check the partner is reachable before sending.
        /// </summary>
        bool IsAvailable();
    }
}
