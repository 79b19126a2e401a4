// Stand-in for the unserved LSP client library: a language client over a JSON-RPC connection, and server processes.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using MediatR;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;
using OmniSharp.Extensions.JsonRpc;
using OmniSharp.Extensions.LanguageServer.Protocol;
using OmniSharp.Extensions.LanguageServer.Protocol.Client;
using OmniSharp.Extensions.LanguageServer.Protocol.Client.Capabilities;
using OmniSharp.Extensions.LanguageServer.Protocol.Client.WorkDone;
using OmniSharp.Extensions.LanguageServer.Protocol.Models;
using OmniSharp.Extensions.LanguageServer.Protocol.Progress;

namespace OmniSharp.Extensions.LanguageServer.Client
{
    /// <summary>Called with the initialize request before it goes to the server.</summary>
    public delegate Task OnLanguageClientInitializeDelegate(ILanguageClient client, InitializeParams request, CancellationToken cancellationToken);

    public static class LanguageClientOptionsExtensions
    {
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<LanguageClientOptions, List<OnLanguageClientInitializeDelegate>> initializeHandlers
            = new System.Runtime.CompilerServices.ConditionalWeakTable<LanguageClientOptions, List<OnLanguageClientInitializeDelegate>>();

        /// <summary>Adds a handler that may change the initialize request.</summary>
        public static LanguageClientOptions OnInitialize(this LanguageClientOptions options, OnLanguageClientInitializeDelegate handler)
        {
            initializeHandlers.GetOrCreateValue(options).Add(handler);
            return options;
        }

        internal static IEnumerable<OnLanguageClientInitializeDelegate> GetInitializeHandlers(LanguageClientOptions options)
            => initializeHandlers.TryGetValue(options, out var list) ? list : new List<OnLanguageClientInitializeDelegate>();
    }

    /// <summary>
    /// A language client: it opens a JSON-RPC connection on the options' input and output, runs the handlers
    /// registered on the options for server requests and notifications, and sends requests to the server.
    /// </summary>
    public class LanguageClient : ILanguageClient, ITextDocumentLanguageClient, INotebookDocumentLanguageClient, IClientLanguageClient,
        IGeneralLanguageClient, IWindowLanguageClient, IWorkspaceLanguageClient
    {
        private readonly LanguageClientOptions options;
        private readonly JsonRpcServer connection;

        private LanguageClient(LanguageClientOptions options)
        {
            this.options = options;
            var serverOptions = new JsonRpcServerOptions
            {
                Input = options.Input,
                Output = options.Output,
                Serializer = options.Serializer,
                LoggerFactory = options.LoggerFactory,
            };
            foreach (var description in options.Handlers)
                serverOptions.Handlers.Add(description);
            connection = JsonRpcServer.Create(serverOptions);
        }

        public static LanguageClient Create(LanguageClientOptions options) => new LanguageClient(options);

        public InitializeParams ClientSettings { get; private set; }

        public InitializeResult ServerSettings { get; private set; }

        public ITextDocumentLanguageClient TextDocument => this;
        public INotebookDocumentLanguageClient NotebookDocument => this;
        public IClientLanguageClient Client => this;
        public IGeneralLanguageClient General => this;
        public IWindowLanguageClient Window => this;
        public IWorkspaceLanguageClient Workspace => this;
        /// <summary>
        /// This stub gives null for the progress, work-done, registration and workspace-folders
        /// managers, whereas the library's client hands out working managers for each of them.
        /// </summary>
        public IProgressManager ProgressManager => null;
        public IServiceProvider Services => connection;
        public IClientWorkDoneManager WorkDoneManager => null;
        public IRegistrationManager RegistrationManager => null;
        public ILanguageClientWorkspaceFoldersManager WorkspaceFoldersManager => null;

        /// <summary>Starts the connection and runs the initialize handshake.</summary>
        public async Task Initialize(CancellationToken token)
        {
            await connection.Initialize(token).ConfigureAwait(false);
            var request = new InitializeParams
            {
                ProcessId = Process.GetCurrentProcess().Id,
                RootPath = options.RootPath,
                RootUri = options.RootUri ?? (string.IsNullOrEmpty(options.RootPath) ? null : DocumentUri.FromFileSystemPath(options.RootPath)),
                InitializationOptions = options.InitializationOptions,
                Capabilities = options.ClientCapabilities ?? new ClientCapabilities(),
                ClientInfo = options.ClientInfo,
                Trace = options.Trace,
            };
            foreach (var handler in LanguageClientOptionsExtensions.GetInitializeHandlers(options))
                await handler(this, request, token).ConfigureAwait(false);
            ClientSettings = request;
            ServerSettings = await connection.SendRequest("initialize", request).Returning<InitializeResult>(token).ConfigureAwait(false);
            connection.SendNotification("initialized", new InitializedParams());
        }

        /// <summary>Asks the server to shut down, then to exit.</summary>
        public async Task Shutdown()
        {
            await connection.SendRequest("shutdown").ReturningVoid(CancellationToken.None).ConfigureAwait(false);
            connection.SendNotification("exit");
        }

        /// <summary>
        /// This stub throws, whereas the library's client registers the handlers while it runs and
        /// returns a disposable that removes them again.
        /// </summary>
        public IDisposable Register(Action<ILanguageClientRegistry> registryAction)
            => throw new NotSupportedException("Handlers are registered on LanguageClientOptions before the client is created.");

        public void SendNotification(string method) => connection.SendNotification(method);
        public void SendNotification<T>(string method, T @params) => connection.SendNotification(method, @params);
        public void SendNotification(IRequest request) => connection.SendNotification(request);
        public IResponseRouterReturns SendRequest<T>(string method, T @params) => connection.SendRequest(method, @params);
        public IResponseRouterReturns SendRequest(string method) => connection.SendRequest(method);
        public Task<TResponse> SendRequest<TResponse>(IRequest<TResponse> request, CancellationToken cancellationToken) => connection.SendRequest(request, cancellationToken);
        bool IResponseRouter.TryGetRequest(long id, out string method, out TaskCompletionSource<JToken> pendingTask)
            => ((IResponseRouter)connection).TryGetRequest(id, out method, out pendingTask);

        public object GetService(Type serviceType) => ((IServiceProvider)connection).GetService(serviceType);

        public void Dispose() => connection.Dispose();
    }

    /// <summary>A language server process the client talks to through its streams.</summary>
    public abstract class ServerProcess : IDisposable
    {
        protected ServerProcess(ILoggerFactory loggerFactory)
        {
            LoggerFactory = loggerFactory;
        }

        protected ILoggerFactory LoggerFactory { get; }

        /// <summary>The stream the client writes to (the server's standard input).</summary>
        public abstract Stream InputStream { get; }

        /// <summary>The stream the client reads from (the server's standard output).</summary>
        public abstract Stream OutputStream { get; }

        public abstract bool IsRunning { get; }

        public abstract Task StartAsync();

        public abstract Task StopAsync();

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }

    /// <summary>A language server started as a process that speaks LSP on its standard input and output.</summary>
    public class StdioServerProcess : ServerProcess
    {
        private readonly ProcessStartInfo startInfo;
        private Process process;

        public StdioServerProcess(ILoggerFactory loggerFactory, ProcessStartInfo startInfo)
            : base(loggerFactory)
        {
            this.startInfo = startInfo ?? throw new ArgumentNullException(nameof(startInfo));
        }

        public override Stream InputStream => process?.StandardInput.BaseStream;

        public override Stream OutputStream => process?.StandardOutput.BaseStream;

        public override bool IsRunning => process != null && !process.HasExited;

        public override Task StartAsync()
        {
            startInfo.UseShellExecute = false;
            startInfo.RedirectStandardInput = true;
            startInfo.RedirectStandardOutput = true;
            startInfo.RedirectStandardError = true;
            startInfo.CreateNoWindow = true;
            process = Process.Start(startInfo);
            var logger = LoggerFactory?.CreateLogger<StdioServerProcess>();
            process.ErrorDataReceived += (s, e) =>
            {
                if (e.Data != null) logger?.LogDebug(e.Data);
            };
            process.BeginErrorReadLine();
            return Task.CompletedTask;
        }

        public override Task StopAsync()
        {
            if (IsRunning)
            {
                process.Kill();
                process.WaitForExit();
            }
            return Task.CompletedTask;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && process != null)
            {
                StopAsync().Wait();
                process.Dispose();
                process = null;
            }
        }
    }
}
