/*
 * Hands each requested category a new TraceLogger; the provider keeps no state, so Dispose has
 * nothing to release.
 */
using Microsoft.Extensions.Logging;

namespace Veldevik.Syntax.Parsers.Lsp.Detail;

internal class TraceLoggerProvider : ILoggerProvider
{
    public ILogger CreateLogger(string categoryName) => new TraceLogger(categoryName);

    public void Dispose()
    {
    }
}
