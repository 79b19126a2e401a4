/*
 * Writes every log message to System.Diagnostics.Trace, prefixed with the category name given at
 * construction.
 */
using System;
using System.Diagnostics;
using Microsoft.Extensions.Logging;

namespace Veldevik.Syntax.Parsers.Lsp.Detail;

internal class TraceLogger : ILogger
{
    public TraceLogger(string name)
    {
        Name = name;
    }

    public string Name { get; }

    public IDisposable? BeginScope<TState>(TState state) => null;

    public bool IsEnabled(LogLevel logLevel) => true;

    public void Log<TState>(
        LogLevel logLevel,
        EventId eventId,
        TState state,
        Exception? exception,
        Func<TState, Exception?, string> formatter)
    {
        // Uses the state's ToString rather than the formatter, so the exception and event ID never
        // appear in the output.
        Trace.WriteLine(Name + ": " + state);
    }
}
