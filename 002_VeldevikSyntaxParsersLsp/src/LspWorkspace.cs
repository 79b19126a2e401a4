using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO.Pipelines;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Veldevik.Common;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;
using OmniSharp.Extensions.LanguageServer.Client;
using OmniSharp.Extensions.LanguageServer.Protocol;
using OmniSharp.Extensions.LanguageServer.Protocol.Client;
using OmniSharp.Extensions.LanguageServer.Protocol.Document;
using OmniSharp.Extensions.LanguageServer.Protocol.Models;
using OmniSharp.Extensions.LanguageServer.Protocol.Workspace;

namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// Represents the workspace for a specific language that interfaces with an LSP server.
/// </summary>
public abstract class LspWorkspace
{
    /// <summary>
    /// Maximum wait time for async operations.
    /// </summary>
    public const int MaxWaitTimeout = 10000;

    private readonly HashSet<LspParser> connectedParsers = new();
    /// <summary>
    /// When both locks are held, languageClientLock is taken first: the LanguageClient getter
    /// reaches ServerProcess through CreateLanguageClient. Never take them in the reverse order.
    /// </summary>
    private readonly object serverProcessLock = new();
    private readonly object languageClientLock = new();

    /// <summary>
    /// Holds the latest diagnostics set per document URI. Entries survive ResetLanguageServer, so a
    /// reconnecting parser still gets the last known results.
    /// </summary>
    private Dictionary<DocumentUri, PublishDiagnosticsParams> diagnostics
        = new();

    /// <summary>
    /// Set by the first handled exception and never cleared, so only one message is shown per
    /// workspace.
    /// </summary>
    private bool exceptionDisplayed;
    private ServerProcess? serverProcess;
    private LanguageClient? languageClient;

    /// <summary>
    /// Initializes a new instance of the <see cref="LspWorkspace"/> class.
    /// </summary>
    protected LspWorkspace()
    {
        // GetLoggerProviders is virtual and runs here, before any derived constructor body, so
        // overrides must not rely on derived fields.
        LoggerFactory = new LoggerFactory(GetLoggerProviders());
        ServerLocator = new(CreateServerLocator);
        // The options check whether a client exists so they can reject changes once the server is
        // connected.
        ServerDeploymentOptions = new(() => IsLanguageClientCreated);
    }

    /// <summary>
    /// Gets the language ID associated with the workspace.
    /// </summary>
    protected internal abstract string LanguageID { get; }

    /// <summary>
    /// Gets the server process of LSP server.
    /// </summary>
    public ServerProcess? ServerProcess
    {
        get
        {
            lock (serverProcessLock)
            {
                // A null result is not cached, so each later access retries the start;
                // HandleExceptionOnce keeps this from showing repeated messages.
                serverProcess ??= CreateServerProcess();
                return serverProcess;
            }
        }
    }

    /// <summary>
    /// Gets a value containing LSP server information.
    /// To set server path, either access server locator functions
    /// or use <see cref="ServerDeploymentMode.ApplicationDefined"/> mode.
    /// </summary>
    [Browsable(false)]
    public ServerDeploymentOptions ServerDeploymentOptions { get; }

    /// <summary>
    /// Gets the language client associated with the workspace.
    /// </summary>
    protected internal LanguageClient? LanguageClient
    {
        get
        {
            lock (languageClientLock)
            {
                if (languageClient is null)
                {
                    languageClient = CreateLanguageClient();
                    // Runs inside the lock and only when a new client was made, so it happens once
                    // per client.
                    if (languageClient is not null)
                        OnLanguageClientInitialized();
                }

                return languageClient;
            }
        }
    }

    /// <summary>
    /// Gets if the language client was created.
    /// </summary>
    protected bool IsLanguageClientCreated
    {
        get
        {
            lock (languageClientLock)
            {
                return languageClient is not null;
            }
        }
    }

    /// <summary>
    /// Gets a value indicating whether the server service connection should work after
    /// a specific client process exits.
    /// </summary>
    protected virtual long? ServerParentProcessId
        => Process.GetCurrentProcess().Id;

    /// <summary>
    /// Gets the server locator object.
    /// </summary>
    protected Lazy<ServerLocator> ServerLocator { get; }

    /// <summary>
    /// Gets the logger factory created on <see cref="GetLoggerProviders"/> method.
    /// </summary>
    protected ILoggerFactory LoggerFactory { get; }

    /// <summary>
    /// Gets workspace root folder path.
    /// </summary>
    protected virtual string WorkspaceRoot
        => string.Empty;

    /// <summary>
    /// Gets initialization options sent with "initialize" request.
    /// </summary>
    protected virtual object? InitializationOptions { get; }

    /// <summary>
    /// Adds the specified parser object to the connected parsers collection
    /// and publishes diagnostics for specified parser.
    /// </summary>
    /// <param name="value">The parser object.</param>
    public void ConnectParser(LspParser value)
    {
        connectedParsers.Add(value);
        // Diagnostics already received for this parser's file are delivered at once, without
        // waiting for the next server notification.
        PublishDiagnosticsToParser(value);
    }

    /// <summary>
    /// Removes the specified parser object from the connected parsers collection.
    /// </summary>
    /// <param name="value">The parser object.</param>
    public void DisconnectParser(LspParser value)
    {
        connectedParsers.Remove(value);
        // Also reached when the parser was never connected, provided the set is empty.
        if (connectedParsers.Count == 0)
            OnAllParsersDisconnected();
    }

    /// <summary>
    /// Publishes the diagnostics to specified parser object.
    /// </summary>
    /// <param name="parser">The parser object.</param>
    internal void PublishDiagnosticsToParser(LspParser parser)
    {
        var fileName = parser.GetFileName();

        // Parsers without a file name cannot be matched to a URI and get no diagnostics.
        if (fileName is null || string.IsNullOrEmpty(fileName))
            return;

        var uri = DocumentUri.FromFileSystemPath(fileName);
        if (!diagnostics.TryGetValue(uri, out var param))
            return;

        parser.OnPublishDiagnostics(param.Diagnostics);
    }

    /// <summary>
    /// Attempts to retrieve the document by the specified name from within the connected parsers.
    /// </summary>
    /// <param name="fileName">The file name to retrieve.</param>
    /// <returns>
    /// The <see cref="LspDocument"/> associated with the specified file name if its file name is matched;
    /// otherwise, null.
    /// </returns>
    internal LspDocument? TryGetDocumentByFileName(string fileName)
    {
        if (fileName is null)
            throw new ArgumentNullException(nameof(fileName));

        foreach (var i in connectedParsers)
        {
            var fn = i.GetFileName();
            // Comparison ignores case, and the first matching parser wins.
            if (fn is not null && fn.Equals(fileName, StringComparison.OrdinalIgnoreCase))
                return i.Document;
        }

        return null;
    }

    /// <summary>
    /// When overridden in a derived class, creates the server locator object.
    /// </summary>
    /// <returns>A server locator object.</returns>
    protected abstract ServerLocator CreateServerLocator();

    /// <summary>
    /// When overridden in a derived class, indicates that all the parser objects
    /// has been disconnected from the LSP workspace. When overridden in a derived
    /// class, most implementations tend to just shutdown the language server at
    /// this point to clear any memory allocated by the language server process for that
    /// language's server in this workspace.
    /// </summary>
    protected virtual void OnAllParsersDisconnected()
        => ResetLanguageServer();

    /// <summary>
    /// Returns a new collection containing all logger providers.
    /// </summary>
    /// <returns>An enumeration of logger prodivers.</returns>
    protected virtual IEnumerable<ILoggerProvider> GetLoggerProviders()
    {
        // No providers by default, so the factory discards all log output.
        yield break;
    }

    /// <summary>
    /// When overridden in a derived class, creates a new <see cref="ServerProcess"/> object to
    /// initialize the server process for the language container using LSP messages. The LSP
    /// client needed to talk to the server relies on the <see cref="ServerProcess"/>.
    /// </summary>
    protected virtual ServerProcess? CreateServerProcess()
    {
        try
        {
            return StartServer();
        }
        catch (Exception e)
        {
            HandleExceptionOnce(e);
            // Null tells the getters that no server is available.
            return null;
        }
    }

    /// <summary>
    /// Resets the language server.
    /// </summary>
    protected async void ResetLanguageServer()
    {
        LanguageClient? client;

        lock (languageClientLock)
        {
            // The client is taken under the lock but awaited outside it, since a lock cannot span
            // an await.
            client = languageClient;
            if (client is null)
                return;
        }

        try
        {
            await client.Shutdown();
        }
        catch
        {
        }

        lock (languageClientLock)
        {
            client.Dispose();
            // Clearing both fields makes the next LanguageClient access start a new process and
            // client.
            languageClient = null;
        }

        lock (serverProcessLock)
        {
            if (serverProcess is not null)
            {
                serverProcess.Dispose();
                serverProcess = null;
            }
        }
    }

    /// <summary>
    /// Handles an exception.
    /// </summary>
    /// <param name="exception">The exception.</param>
    protected virtual void HandleException(Exception exception)
    {
        MessageBoxHandler.Show(
            exception.ToString(),
            "Unhandled exception in LSP parser.",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error);
    }

    /// <summary>
    /// Handles an exception once. The second call will do nothing.
    /// </summary>
    /// <param name="exception">The exception.</param>
    protected virtual void HandleExceptionOnce(Exception exception)
    {
        if (exceptionDisplayed)
            return;

        exceptionDisplayed = true;
        HandleException(exception);
    }

    /// <summary>
    ///"Starts" the server.
    /// </summary>
    protected virtual ServerProcess StartServer()
        => new StdioServerProcess(LoggerFactory, ServerLocator.Value.GetServerStartInfo(ServerDeploymentOptions));

    /// <summary>
    /// Called when the language client has been created.
    /// </summary>
    protected virtual void OnLanguageClientInitialized()
    {
    }

    /// <summary>
    /// When overridden in a derived class, initializes the LSP client
    /// to use for the language client if and when the LSP client is accessed by the LSP workspace.
    /// </summary>
    /// <returns>An LSP client object.</returns>
    protected virtual LanguageClient? CreateLanguageClient()
    {
        if (ServerProcess is null)
            return null;

        // Task.Run keeps the awaited work off the caller's synchronization context, so the
        // blocking Wait does not deadlock the UI thread. Wait gives up after MaxWaitTimeout (10 s)
        // and creation continues anyway.
        Task.Run(async () => { await ServerProcess.StartAsync(); }).Wait(MaxWaitTimeout);

        var clientOptions = InitClientOptions();
        if (clientOptions is null)
            return null;

        var client = LanguageClient.Create(clientOptions);

        // The client is returned even if initialization has not finished within the timeout.
        Task.Run(async () => { await client.Initialize(CancellationToken.None); }).Wait(MaxWaitTimeout);

        return client;
    }

    /// <summary>
    /// Initializes client options used in <see cref="CreateLanguageClient"/>.
    /// </summary>
    /// <returns>An instance of new <see cref="LanguageClientOptions"/> object.</returns>
    protected virtual LanguageClientOptions? InitClientOptions()
    {
        if (ServerProcess is null)
            return null;

        // The streams are crossed: the client reads the server's output and writes to the server's
        // input.
        LanguageClientOptions result = new()
        {
            Input = PipeReader.Create(ServerProcess.OutputStream),
            Output = PipeWriter.Create(ServerProcess.InputStream),
            InitializationOptions = InitializationOptions,
        };

        // An empty root leaves RootPath unset rather than sending an empty path.
        if (!string.IsNullOrEmpty(WorkspaceRoot))
            result.RootPath = WorkspaceRoot;
        result.OnInitialize(OnInitializeAsync);
        result.OnPublishDiagnostics(OnPublishDiagnostics);
        result.OnConfiguration(OnConfigurationAsync);

        return result;
    }

    private void OnPublishDiagnostics(PublishDiagnosticsParams request)
    {
        // Replaces any earlier set for the same URI, since each notification carries the full list
        // for that document.
        diagnostics[request.Uri] = request;
        // Every parser is refreshed; each one looks up only its own file's entry.
        foreach (var i in connectedParsers)
        {
            PublishDiagnosticsToParser(i);
        }
    }

    private Task<Container<JToken>> OnConfigurationAsync(ConfigurationParams arg)
    {
        // Each requested section maps to null, so "a" and "b" give {"a":null,"b":null}. A
        // duplicate or null section makes ToDictionary throw.
        List<string?> items = arg.Items.Select(x => x.Section).ToList();
        JToken result
            = JObject.FromObject(items.ToDictionary(x => x!, x => (object?)null, StringComparer.Ordinal));
        return Task.FromResult(new Container<JToken>(result));
    }

    private Task OnInitializeAsync(
        ILanguageClient client,
        InitializeParams request,
        CancellationToken cancellationToken)
    {
        if (ServerParentProcessId.HasValue)
        {
            // Set by reflection; if the request type has no such property, the call is skipped.
            var property = request.GetType().GetProperty("ProcessId");
            property?.SetValue(
                request,
                (long)Process.GetCurrentProcess().Id);
        }

        return Task.CompletedTask;
    }
}
