/*
 * Error body with a code and a message, embedded in many responses here.
 */
using Microsoft.Extensions.Logging;

namespace mimevel.apiclient.cashlink.error
{
    public class Error
    {
        public string code { get; set; }
        public string message { get; set; }
    }
}
