using mimevel.common;
using mimevel.interfaces;

using Newtonsoft.Json;
using System.Net.Http;

namespace mimevel.apiclient
{
    /// <summary>
    /// Chooses whether a request is logged every time or only on errors; MinimalOnly requests are
    /// only traced.
    /// </summary>
    public enum RequestLogLevel { EveryRequest, OnlyErrors, MinimalOnly }
}
