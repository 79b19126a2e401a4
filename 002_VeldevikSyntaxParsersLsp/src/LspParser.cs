/*
 * Lets an editor syntax parser use a language server while coloring stays local. A TextMate
 * tokenizer does line coloring, smart indent and, unless a subclass turns it off, typed-character
 * formatting; a workspace's language client serves declarations, references, folding, range and
 * on-type formatting, completion and diagnostics. The workspace sits in a scope that parsers can
 * share and is first built by CreateWorkspace. UpdateDocument sends didOpen once per file, then
 * the whole text as a change, and makes a new cached document. Incoming diagnostics are kept,
 * posted to the context of the thread that first set Strings, and turned into errors by
 * GetSyntaxErrors. Every request kind owns a cancellation source: a new request cancels the one
 * before it, and StopParsing cancels them all.
 */
using System.ComponentModel;
using System.Drawing;

using Veldevik.Common;
using Veldevik.Syntax;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Lexer;
using Veldevik.Syntax.Parsers.Lsp.Detail;
using Veldevik.Syntax.Parsers.TextMate;

using OmniSharp.Extensions.LanguageServer.Client;
using OmniSharp.Extensions.LanguageServer.Protocol;
using OmniSharp.Extensions.LanguageServer.Protocol.Client;
using OmniSharp.Extensions.LanguageServer.Protocol.Document;
using OmniSharp.Extensions.LanguageServer.Protocol.Models;
using OmniSharp.Extensions.LanguageServer.Protocol.Window;

namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// CreateWorkspace is left to subclasses. InitLexer makes the tokenizer, so members that use it
/// with ! rely on InitLexer having run.
/// </summary>
public abstract class LspParser : SyntaxParser, ILspDocumentProvider
{
    /// <summary>
    /// Each CodeCompletion call cancels and replaces it, leaving only the newest completion request
    /// alive; StopParsing cancels it and sets the field to null.
    /// </summary>
    private CancellationTokenSource? completionTokenSource;
    /// <summary>
    /// Reference and declaration searches build their own source only if the caller gives no token,
    /// yet a new search still cancels the earlier source even when the caller supplies one.
    /// </summary>
    private CancellationTokenSource? referenceTokenSource;
    private CancellationTokenSource? declarationTokenSource;
    /// <summary>
    /// Each Outline call that reaches the server replaces it.
    /// </summary>
    private CancellationTokenSource? outlineTokenSource;
    /// <summary>
    /// Set once didOpen has gone out for the current file; Prepare resets it on NewFile, FileSelect
    /// and FileDeactivate so the next UpdateDocument opens the file again.
    /// </summary>
    private bool opened;
    /// <summary>
    /// Cached view of the file on the server side, rebuilt by UpdateDocument; it remains null
    /// without a file name or language client, and the Document getter retries on every read.
    /// </summary>
    private LspDocument? document;
    /// <summary>
    /// Newest diagnostics snapshot, swapped whole on every publish and converted only when
    /// GetSyntaxErrors runs.
    /// </summary>
    private Diagnostic[]? publishedDiagnostics;
    /// <summary>
    /// Made on the first assignment of Strings, so Post delivers callbacks to that thread's
    /// synchronization context; OnPublishDiagnostics throws while it is null.
    /// </summary>
    private AsyncOperation? uiThreadOperation;
    /// <summary>
    /// UpdateDocument clears it; with OnPublishDiagnosticsFilterRequired true, only the first
    /// publish after that produces a Notify.
    /// </summary>
    private bool publishDiagnosticsProcessed;
    /// <summary>
    /// Built lazily by the WorkspaceScope getter; a newly assigned scope can bind this parser to a
    /// different workspace.
    /// </summary>
    private LspWorkspaceScope? workspaceScope;
    private TextMateTokenizer? tokenizer;

    protected LspParser()
        : this(null)
    {
    }

    protected LspParser(IContainer? container)
        : base(container)
    {
    }

    /// <summary>
    /// The scheme is the tokenizer's; both accessors depend on InitLexer having run.
    /// </summary>
    public override ILexScheme Scheme
    {
        get => Tokenizer!.Scheme;
        set => Tokenizer!.Scheme = value;
    }

    /// <summary>
    /// Returns the tokenizer's theme as the name of its enum member.
    /// </summary>
    public string ThemeName
    {
        get => tokenizer!.ThemeName.ToString();

        set
        {
            // A string that is no ThemeName member, or that names the theme already in use, is
            // dropped, and no repaint follows.
            if (Enum.TryParse<Veldevik.Syntax.Parsers.TextMate.ThemeName>(value, out var newValue) &&
                tokenizer!.ThemeName != newValue)
            {
                tokenizer.ThemeName = newValue;
                OnThemeNameChanged();
            }
        }
    }

    public override IStringList? Strings
    {
        get
        {
            return base.Strings;
        }

        set
        {
            // Later diagnostics notifications go to the context of the thread making this first
            // assignment; further assignments leave that context as it is.
            uiThreadOperation ??= AsyncOperationManager.CreateOperation(null);

            // Repaint the code when Strings are set.
            if (!ReferenceEquals(base.Strings, value))
            {
                base.Strings = value;
                // The tokenizer shares the same list, so coloring tracks the new text.
                tokenizer!.Strings = value;
                ReparseText();
            }
        }
    }

    [Browsable(false)]
    public LspRepository? Repository
    {
        get
        {
            // The cast is valid for the repository built by CreateRepository, which creates an
            // LspRepository.
            return (LspRepository?)CompletionRepository;
        }
    }

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public LspDocument? Document
    {
        get
        {
            // A null document calls UpdateDocument, which may send didOpen and didChange; if there
            // is still no file name or client it stays null and the next read tries again.
            if (document is null)
                UpdateDocument();
            return document;
        }
    }

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public LspWorkspace Workspace
    {
        get
        {
            // A scope can be shared. The first reader builds the workspace, applies the scope's
            // initializer before storing it in the scope, and connects itself; later readers
            // receive the stored instance and are not connected here.
            var scope = WorkspaceScope;
            var workspace = scope.Workspace;
            if (workspace is null)
            {
                workspace = CreateWorkspace();
                if (scope.WorkspaceInitializer is not null)
                    scope.WorkspaceInitializer(workspace);
                scope.Workspace = workspace;
                workspace.ConnectParser(this);
            }

            return workspace;
        }
    }

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public LspWorkspaceScope WorkspaceScope
    {
        get
        {
            if (workspaceScope is null)
                workspaceScope = new LspWorkspaceScope();

            return workspaceScope;
        }

        set
        {
            // A null scope throws ArgumentNullException, and reassigning the current one is a
            // no-op.
            if (value is null)
                throw new ArgumentNullException();

            if (ReferenceEquals(workspaceScope, value))
                return;

            // The old workspace is taken before the swap; reading Workspace afterwards builds one
            // in the new scope if it lacks one. OnWorkspaceChanged fires only when the two
            // instances differ, so scopes sharing one workspace cause no reconnection.
            var oldWorkspace = workspaceScope?.Workspace;
            workspaceScope = value;
            var newWorkspace = Workspace;
            if (!ReferenceEquals(oldWorkspace, newWorkspace))
                OnWorkspaceChanged(oldWorkspace, newWorkspace);
        }
    }

    public override string FileName
    {
        get
        {
            return base.FileName;
        }

        set
        {
            // Only an actual change resyncs the document, so reassigning the same name sends
            // nothing.
            if (base.FileName != value)
            {
                base.FileName = value;
                UpdateDocument();
            }
        }
    }

    public override char[] SmartFormatChars
    {
        get
        {
            return base.SmartFormatChars;
        }

        set
        {
            base.SmartFormatChars = value;

            // Without a tokenizer yet there is nothing to forward to; CreateTokenizer takes the
            // current value when it builds one.
            if (tokenizer is not null)
                tokenizer.SmartFormatChars = value;
        }
    }

    protected TextMateTokenizer? Tokenizer => tokenizer;

    protected abstract LspWorkspace CreateWorkspace();

    /// <summary>
    /// A new extension is passed to the tokenizer and the InitTokenizer hook then runs; an
    /// unchanged value skips both.
    /// </summary>
    protected virtual string? LanguageExtension
    {
        get => tokenizer!.LanguageExtension;
        set
        {
            if (tokenizer!.LanguageExtension != value)
            {
                tokenizer.LanguageExtension = value;
                InitTokenizer();
            }
        }
    }

    /// <summary>
    /// With true, only the first diagnostics publish after each UpdateDocument raises a
    /// notification; later ones are stored silently.
    /// </summary>
    protected virtual bool OnPublishDiagnosticsFilterRequired => false;

    /// <summary>
    /// With false, typed-character formatting is handed to the server's on-type formatting rather
    /// than the tokenizer.
    /// </summary>
    protected virtual bool UseTokenizerForSmartFormat => true;

    /// <summary>
    /// Reads through Workspace, which builds the workspace if the scope has none; null while that
    /// workspace has no client.
    /// </summary>
    private LanguageClient? LanguageClient => Workspace.LanguageClient;

    public bool LoadThemeFromPath(string path)
    {
        return tokenizer!.LoadThemeFromPath(path);
    }

    public bool LoadThemeFromStream(Stream stream)
    {
        return tokenizer!.LoadThemeFromStream(stream);
    }

    public override int ParseText(
        int state,
        int line,
        string str,
        ref StringItemInfo[]? colorData)
    {
        // Line coloring never involves the server: the tokenizer passes its state from one line to
        // the next.
        return tokenizer!.ParseText(state, line, str, ref colorData);
    }

    public override void ResetOptions()
    {
        Options = SyntaxOptions.ParseBackground | SyntaxOptions.ParseVisible
            | SyntaxOptions.Outlining
            | SyntaxOptions.HoverInfo;
    }

    /// <inheritdoc />
    public override void Prepare(
        string? fileName,
        IStringList? lines,
        ISyntaxTree? syntaxTree,
        bool useThread,
        PrepareReason reason = PrepareReason.None)
    {
        // Base preparation comes first. Creating, selecting or leaving a file resets the opened
        // flag so UpdateDocument sends didOpen again with the current text; any other reason keeps
        // the current document.
        base.Prepare(fileName, lines, syntaxTree, useThread, reason);

        switch (reason)
        {
            case PrepareReason.NewFile:
            case PrepareReason.FileSelect:
            case PrepareReason.FileDeactivate:
                opened = false;
                UpdateDocument();
                break;
        }
    }

    public override int GetSmartIndent(int index, bool autoIndent)
    {
        // UpdateDocument flags the tokenizer as dirty, so it reparses here rather than indenting
        // from stale state.
        Tokenizer!.ReparseIfNeeded();
        return Tokenizer.GetSmartIndent(index, autoIndent);
    }

    public override string GetSmartIndentString(int index, bool autoIndent, bool useSpaces, int spacesInTab)
    {
        Tokenizer!.ReparseIfNeeded();
        return Tokenizer.GetSmartIndentString(index, autoIndent, useSpaces, spacesInTab);
    }

    public override bool SmartFormat(ref Point pos, bool useSpaces, int spacesInTab, ITextUndoList? operations, string key = "")
    {
        // Formatting happens only for a non-empty key whose first character is in
        // SmartFormatChars; with ';' listed, key ";" formats, whereas "a" or "" returns true and
        // does nothing.
        if (!string.IsNullOrEmpty(key) && SmartFormatChars.Contains(key[0]))
        {
            if (UseTokenizerForSmartFormat)
            {
                Tokenizer!.ReparseIfNeeded();
                // The tokenizer path runs synchronously and its result goes back to the caller.
                return Tokenizer.SmartFormat(ref pos, useSpaces, spacesInTab, operations, key);
            }
            else
            {
                // This call is not awaited: true comes back immediately, operations is left
                // unchanged, and any edits turn up later in a TextChangesEventArgs notification.
                SmartFormatAsync(pos, key, useSpaces, spacesInTab);
            }
        }

        return true;
    }

    public override bool SmartFormat(ref Point start, ref Point end, bool useSpaces, int spacesInTab, bool extended, ITextUndoList? operations)
    {
        // Range formatting is always a server request that is not awaited; extended and operations
        // go unused, and edits arrive later by Notify.
        SmartFormatAsync(start, end, useSpaces, spacesInTab);
        return true;
    }

    public override void StopParsing()
    {
        base.StopParsing();

        // Each source present is cancelled and its field nulled, so the next request of that kind
        // begins with a fresh source.
        var r = referenceTokenSource;
        if (r is not null)
        {
            r.Cancel();
            referenceTokenSource = null;
        }

        r = declarationTokenSource;
        if (r is not null)
        {
            r.Cancel();
            declarationTokenSource = null;
        }

        r = outlineTokenSource;
        if (r is not null)
        {
            r.Cancel();
            outlineTokenSource = null;
        }

        r = completionTokenSource;
        if (r is not null)
        {
            r.Cancel();
            completionTokenSource = null;
        }
    }

    public override ICodeCompletionRepository CreateRepository()
    {
        // Gives the repository this parser; the Repository property casts it back.
        var result = new LspRepository(CaseSensitive, this, null);
        return result;
    }

    public override void ResetParseInterval()
    {
        ParseInterval = ParserConsts.DefaultSyntaxInterval;
    }

    public override bool ShouldSerializeParseInterval()
    {
        return ParseInterval != ParserConsts.DefaultSyntaxInterval;
    }

    public override CodeCompletionType GetCompletionType(char ch)
    {
        switch (ch)
        {
            case '.':
                return CodeCompletionType.Name;
            case '(':
            case ',':
                return CodeCompletionType.Params;
            case '<':
                return CodeCompletionType.Markup;
            default:
                // Any other character in CodeCompletionChars starts name completion; everything
                // else uses the base mapping.
                if (Array.IndexOf(CodeCompletionChars, ch) >= 0)
                    return CodeCompletionType.Name;
                return base.GetCompletionType(ch);
        }
    }

    public override async Task<SymbolLocation?> FindDeclarationAsync(Point position, CancellationToken cancellationToken = default)
    {
        // An earlier declaration search begun here is cancelled before starting anew.
        declarationTokenSource?.Cancel();

        // A fresh internal source, cancellable by StopParsing or the next call, is made only when
        // no token is passed; a caller's token is used unchanged and not linked to it.
        if (cancellationToken == CancellationToken.None)
        {
            declarationTokenSource = new CancellationTokenSource();
            cancellationToken = declarationTokenSource.Token;
        }

        // With no client or no document there is nothing to query, so the result is null.
        if (LanguageClient is null || Document is null)
        {
            return null;
        }

        LocationOrLocationLinks? locations = null;
        try
        {
            locations = await LanguageClient.TextDocument.RequestDefinition(
                new DefinitionParams
                {
                    TextDocument = Document.FileName!,
                    Position = new OmniSharp.Extensions.LanguageServer.Protocol.Models.Position(position.Y, position.X),
                },
                cancellationToken);
        }
        catch (OmniSharp.Extensions.JsonRpc.Server.RequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }

        // Swallowed server errors and cancellations end up here as null, the same as an empty
        // answer; when several results come back only the first is used.
        if (locations is null || !locations.Any())
        {
            return null;
        }

        var first = locations.First();
        return first.LspLocationToSymbolLocation();
    }

    public override async Task<int> FindReferencesAsync(
        Point position,
        IRangeList references,
        bool allDocuments,
        CancellationToken cancellationToken = default)
    {
        // Uses the same cancellation scheme as FindDeclarationAsync, with a separate source.
        referenceTokenSource?.Cancel();

        if (cancellationToken == CancellationToken.None)
        {
            referenceTokenSource = new CancellationTokenSource();
            cancellationToken = referenceTokenSource.Token;
        }

        await FindReferencesCoreAsync(position, references, allDocuments, cancellationToken);
        // The count comes from the list after appending, so anything the caller had put in it
        // beforehand is counted too.
        return references.Count;
    }

    /// <summary>
    /// Fire-and-forget entry point: every call cancels the previous completion request and starts
    /// another with its own token.
    /// </summary>
    public override async void CodeCompletion(string text, StringItemInfo[]? textData, Point position, CodeCompletionArgs e)
    {
        completionTokenSource?.Cancel();

        completionTokenSource = new CancellationTokenSource();

        await DoCodeCompletionAsync(position, e, completionTokenSource.Token, e.AllowAsync);
    }

    public async Task DoCodeCompletionAsync(
        Point position,
        CodeCompletionArgs e,
        CancellationToken cancellationToken,
        bool async)
    {
        try
        {
            // None means no completion is wanted here, so nothing is requested or shown.
            e.CompletionType = GetCompletionType(e);
            if (e.CompletionType == CodeCompletionType.None)
                return;

            // Saved so the code can tell afterwards whether the repository moved the start
            // position.
            Point startPos = e.StartPosition;

            if (e.NeedReparse)
            {
                // Sends the current text to the server first, so completion reflects the latest
                // edits.
                UpdateDocument();
            }

            try
            {
                // Cancellation is swallowed here, and the rest of the method still runs with
                // whatever provider e now holds.
                await Repository!.CodeCompletionAsync(position, e, cancellationToken);
            }
            catch (OperationCanceledException)
            {
            }

            switch (e.CompletionType)
            {
                case CodeCompletionType.Snippet:
                    // Snippets are served by the local snippet provider rather than the server.
                    e.Provider = CodeSnippets;
                    e.Interval = 0;
                    break;
                case CodeCompletionType.WordList:
                    e.Interval = 0;
                    break;
                case CodeCompletionType.Member:
                case CodeCompletionType.Name:
                    if (e.Provider is IListMembers listMembers)
                    {
                        listMembers.ShowDescriptions = true;
                        listMembers.ShowResults = false;
                        listMembers.ShowQualifiers = false;

                        // For member completion with a typed name, the matching entry is
                        // preselected only if the list already has a selection or the start
                        // position changed during the request; a new list with SelIndex -1 and the
                        // same start leaves nothing selected.
                        if (e.CompletionType == CodeCompletionType.Member &&
                            !string.IsNullOrEmpty(e.CompletionName))
                        {
                            int i = 0;
                            if (listMembers.Count > 0 &&
                                FindMember(e.CompletionName, listMembers, out i))
                            {
                                if (listMembers.SelIndex >= 0 ||
                                    !e.StartPosition.Equals(startPos))
                                {
                                    e.SelIndex = i;
                                }
                            }
                        }
                    }

                    e.Interval = 0;
                    break;
                // Parameter hints keep the interval already set on e.
                case CodeCompletionType.Params:
                    if (e.Provider is IListMembers list)
                    {
                        list.ShowParams = true;
                        list.ShowQualifiers = false;
                    }

                    break;
                default:
                    // All remaining kinds appear after the default completion delay rather than at
                    // once.
                    e.Interval = SyntaxConsts.DefaultCompletionDelay;
                    break;
            }

            // Only a provider with entries is shown; an empty answer produces no notification.
            e.NeedShow = e.Provider is not null &&
                e.Provider.Count > 0;

            if (e.NeedShow)
            {
                Notify(e);
            }
        }
        catch (OperationCanceledException)
        {
        }
    }

    public override bool SupportsAsyncParsing() => true;

    public override bool SupportsAdvancedFormatting() => false;

    public override async void Outline()
    {
        // When the server offers no folding, the base outlining is used.
        if (!SupportsOutlining())
        {
            base.Outline();
            return;
        }

        // The earlier outline request is cancelled so only the latest result gets announced.
        outlineTokenSource?.Cancel();

        outlineTokenSource = new CancellationTokenSource();
        var token = outlineTokenSource.Token;

        var ranges = new List<IRange>();
        await OutlineAsync(ranges, token);
        // Notify fires even after a failed or cancelled request, and then carries an empty range
        // list.
        Notify(new OutliningEventArgs(ranges));
    }

    internal void OnPublishDiagnostics(Container<Diagnostic>? diagnostics)
    {
        // The snapshot is saved before posting, so it is in place when the posted callback asks
        // for a reparse and GetSyntaxErrors reads it.
        publishedDiagnostics = diagnostics!.ToArray();

        // No context exists until Strings has been assigned once, so diagnostics that arrive
        // earlier raise InvalidOperationException.
        if (uiThreadOperation is null)
            throw new InvalidOperationException();

        uiThreadOperation.Post(
            _ =>
            {
                // Executes on the captured context; without the filter each publish notifies, with
                // it only the first after UpdateDocument.
                if (!OnPublishDiagnosticsFilterRequired ||
                publishDiagnosticsProcessed == false)
                {
                    publishDiagnosticsProcessed = true;
                    Notify(new SyntaxParserEventArgs(true, false, -1, -1));
                }
            },
            null);
    }

    internal string? GetFileName()
    {
        var result = FileName;
        // An empty name counts as no file, so UpdateDocumentCore sends nothing.
        if (result == string.Empty)
            return null;
        return result;
    }

    protected virtual void OnThemeNameChanged()
    {
        // The range spans 0 to int.MaxValue, so the notification is not confined to any part of
        // the text.
        var args = new SyntaxParserEventArgs(true, true, 0, int.MaxValue);

        Notify(args);
    }

    /// <inheritdoc />
    protected override void AfterLoad()
    {
        // After loading completes, the document is synced with the server.
        base.AfterLoad();
        UpdateDocument();
    }

    protected virtual void OnWorkspaceChanged(
        LspWorkspace? oldValue,
        LspWorkspace? newValue)
    {
        // Shifts this parser's registration from the old workspace to the new one and rebuilds the
        // document through the new client.
        oldValue?.DisconnectParser(this);
        newValue?.ConnectParser(this);
        UpdateDocument();
    }

    protected virtual void UpdateDocument()
    {
        // So we can post Notify(...) after text document is opened.
        publishDiagnosticsProcessed = false;

        // Held so the old and new file names can be compared afterwards.
        var oldDocument = document;
        document = UpdateDocumentCore();
        // Flags the tokenizer as dirty so the next indent or format call reparses first.
        Tokenizer!.IsDirty = true;

        // Notify when the FileName has changed.
        if (oldDocument?.FileName != document?.FileName)
            OnDocumentFileNameChanged();
    }

    protected virtual TextMateTokenizer CreateTokenizer()
    {
        var result = new TextMateTokenizer();
        // Copied here since the SmartFormatChars setter only forwards to a tokenizer that already
        // exists.
        result.SmartFormatChars = SmartFormatChars;
        return result;
    }

    /// <summary>
    /// Hook called after LanguageExtension changes; does nothing by default.
    /// </summary>
    protected virtual void InitTokenizer()
    {
    }

    protected override void InitLexer()
    {
        // The tokenizer is built before base initialization, so it is already there for anything
        // that initialization touches.
        tokenizer = CreateTokenizer();
        base.InitLexer();
    }

    protected override void Dispose(bool disposing)
    {
        // Outstanding requests are cancelled on both the disposing and the finalizer path.
        StopParsing();

        if (disposing)
        {
            tokenizer?.Dispose();

            // Reading Workspace builds one if the scope has none, and this parser is then
            // disconnected from it.
            Workspace.DisconnectParser(this);
        }

        base.Dispose(disposing);
    }

    protected virtual void OnDocumentFileNameChanged()
    {
        // Asks the workspace to publish diagnostics to this parser again after its file name
        // changed.
        Workspace.PublishDiagnosticsToParser(this);
    }

    protected override void GetSyntaxErrors(IList<ISyntaxError> errors, ISyntaxNode node)
    {
        // The node is ignored: the list is refilled only from the newest server diagnostics, and
        // an override that returns null from DiagnosticToSyntaxError leaves that entry out.
        errors.Clear();
        if (publishedDiagnostics is null)
            return;
        foreach (var item in publishedDiagnostics)
        {
            var d = DiagnosticToSyntaxError(item);
            if (d is not null)
            {
                errors.Add(d);
            }
        }
    }

    protected virtual ISyntaxError? DiagnosticToSyntaxError(Diagnostic value)
    {
        // The diagnostic code supplies both Name and ErrorCode, and an absent severity is treated
        // as Information.
        return new SyntaxError()
        {
            Range = value.Range.LspRangeToRange(),
            Description = value.Message,
            Name = value.Code?.LspDiagnosticCodeToString(),
            ErrorCode = value.Code?.LspDiagnosticCodeToString(),
            ErrorType = (value.Severity ?? DiagnosticSeverity.Information).LspSeverityToErrorType(),
        };
    }

    protected virtual string GetDocumentText()
    {
        // With no string list the server gets empty text.
        if (Strings is not null)
            return Strings.Text;
        return string.Empty;
    }

    protected virtual IOutlineRange? LspFoldingRangeToOutlineRange(FoldingRange value)
    {
        return value.LspFoldingRangeToOutlineRange();
    }

    protected virtual string GetLocationSourceText(Location value)
    {
        // Provides a preview line for a reference: the line where the location begins, from the
        // workspace's document for that file; an unknown file or a line outside 0..Count-1 yields
        // an empty string.
        var doc = Workspace.TryGetDocumentByFileName(value.Uri.GetFileSystemPath());
        if (doc is null)
            return string.Empty;
        var strings = doc.Strings;
        var y = value.Range.Start.Line;
        if (y < 0 || y >= strings.Count)
            return string.Empty;
        return strings[y];
    }

    protected async Task SmartFormatAsync(
        Point start,
        Point end,
        bool useSpaces,
        int spacesInTab,
        IList<TextEdit> edits,
        CancellationToken cancellationToken)
    {
        if (LanguageClient is null || Document is null)
        {
            return;
        }

        // Capability test: null means unsupported, and so does a plain boolean false, while true
        // or an options object means range formatting is available.
        BooleanOr<DocumentRangeFormattingRegistrationOptions.StaticOptions>? documentRangeFormattingProvider =
            LanguageClient.ServerSettings?.Capabilities?.DocumentRangeFormattingProvider;

        if (documentRangeFormattingProvider is null ||
            (!documentRangeFormattingProvider.IsValue && documentRangeFormattingProvider.Bool == false))
        {
            return;
        }

        TextEditContainer? container = null;
        try
        {
            // Trimming trailing whitespace is disabled, while tab size and spaces follow the
            // editor's settings.
            container = await LanguageClient.TextDocument.RequestDocumentRangeFormatting(
                new DocumentRangeFormattingParams
                {
                    TextDocument = Document.FileName!,

                    Range = new OmniSharp.Extensions.LanguageServer.Protocol.Models.Range(
                        new OmniSharp.Extensions.LanguageServer.Protocol.Models.Position(start.Y, start.X),
                        new OmniSharp.Extensions.LanguageServer.Protocol.Models.Position(end.Y, end.X)),
                    Options = new FormattingOptions
                    {
                        TabSize = spacesInTab,
                        InsertSpaces = useSpaces,
                        TrimTrailingWhitespace = false,
                    },
                },
                cancellationToken);
        }
        catch (OmniSharp.Extensions.JsonRpc.Server.RequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }

        // Server errors and cancellation leave container null, and the edit list is left
        // unchanged.
        if (container is null)
        {
            return;
        }

        // Edits are added after whatever the caller already put in the list.
        foreach (var item in container)
        {
            edits.Add(item);
        }
    }

    protected async Task SmartFormatAsync(
        Point position,
        string character,
        bool useSpaces,
        int spacesInTab,
        IList<TextEdit> edits,
        CancellationToken cancellationToken)
    {
        if (LanguageClient is null || Document is null)
        {
            return;
        }

        var documentOnTypeFormattingProvider = LanguageClient.ServerSettings?.Capabilities?.DocumentOnTypeFormattingProvider;

        // This capability is an options object, so only its absence turns on-type formatting off.
        if (documentOnTypeFormattingProvider is null)
        {
            return;
        }

        TextEditContainer? container = null;

        try
        {
            // The typed key is sent as the trigger character along with the caret position.
            container = await LanguageClient.TextDocument.RequestDocumentOnTypeFormatting(
                new DocumentOnTypeFormattingParams
                {
                    TextDocument = Document.FileName!,
                    Position = new OmniSharp.Extensions.LanguageServer.Protocol.Models.Position(
                        position.Y,
                        position.X),
                    Character = character,
                    Options = new FormattingOptions
                    {
                        TabSize = spacesInTab,
                        InsertSpaces = useSpaces,
                        TrimTrailingWhitespace = false,
                    },
                },
                cancellationToken);
        }
        catch (OmniSharp.Extensions.JsonRpc.Server.RequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }

        if (container is null)
        {
            return;
        }

        foreach (var item in container)
        {
            edits.Add(item);
        }
    }

    protected async Task OutlineAsync(IList<IRange> ranges, CancellationToken cancellationToken)
    {
        if (LanguageClient is null || Document is null)
        {
            return;
        }

        BooleanOr<FoldingRangeRegistrationOptions.StaticOptions>? foldingRangeProvider =
            LanguageClient.ServerSettings?.Capabilities?.FoldingRangeProvider;

        // Applies the boolean-or-options test used for range formatting to folding ranges.
        if (foldingRangeProvider is null ||
            (!foldingRangeProvider.IsValue && foldingRangeProvider.Bool == false))
        {
            return;
        }

        Container<FoldingRange>? foldingRanges = null;

        try
        {
            foldingRanges =
                await LanguageClient.TextDocument.RequestFoldingRange(
                    new FoldingRangeRequestParam
                    {
                        TextDocument = Document.FileName!,
                    },
                    cancellationToken);
        }
        catch (OmniSharp.Extensions.JsonRpc.Server.RequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }

        if (foldingRanges is null)
        {
            return;
        }

        // Every folding range goes through the overridable conversion hook before it is added.
        foreach (var item in
            foldingRanges
                .Select(x => LspFoldingRangeToOutlineRange(x)))
        {
            ranges.Add(item!);
        }
    }

    protected async Task FindReferencesCoreAsync(
        Point position,
        IRangeList references,
        bool allDocuments,
        CancellationToken cancellationToken)
    {
        // An all-document search asks for references across files; otherwise document highlights
        // restrict the result to this file.
        if (allDocuments)
        {
            await FindReferencesInAllDocumentsAsync(position, references, cancellationToken);
        }
        else
        {
            await FindReferencesInCurrentDocumentAsync(position, references, cancellationToken);
        }
    }

    protected async Task SmartFormatAsync(
    Point start,
    Point end,
    bool useSpaces,
    int spacesInTab,
    CancellationToken cancellationToken = default)
    {
        var edits = new List<TextEdit>();
        await SmartFormatAsync(start, end, useSpaces, spacesInTab, edits, cancellationToken);
        var operations = new TextUndoList();
        foreach (var item in edits)
        {
            operations.Add(new TextUndo(
                new Point(item.Range.Start.Character, item.Range.Start.Line),
                new Point(item.Range.End.Character, item.Range.End.Line),
                item.NewText,
                null));
        }

        // All edits are sent in a single notification, and none is sent when the server returned
        // no edits.
        if (operations.Count > 0)
        {
            Notify(new TextChangesEventArgs(operations));
        }
    }

    protected async Task SmartFormatAsync(
    Point pos,
    string key,
    bool useSpaces,
    int spacesInTab,
    CancellationToken cancellationToken = default)
    {
        // Same conversion as the range overload, applied to on-type formatting edits.
        var edits = new List<TextEdit>();
        await SmartFormatAsync(pos, key, useSpaces, spacesInTab, edits, cancellationToken);
        var operations = new TextUndoList();
        foreach (var item in edits)
        {
            operations.Add(new TextUndo(
                new Point(item.Range.Start.Character, item.Range.Start.Line),
                new Point(item.Range.End.Character, item.Range.End.Line),
                item.NewText,
                null));
        }

        if (operations.Count > 0)
        {
            Notify(new TextChangesEventArgs(operations));
        }
    }

    protected async Task FindReferencesInCurrentDocumentAsync(
        Point position,
        IRangeList references,
        CancellationToken cancellationToken)
    {
        DocumentHighlightContainer? locations = null;

        if (LanguageClient is null || Document is null)
        {
            return;
        }

        BooleanOr<DocumentHighlightRegistrationOptions.StaticOptions>? referencesProvider =
            LanguageClient.ServerSettings?.Capabilities?.DocumentHighlightProvider;

        // The document highlight capability decides whether current-file references can be
        // requested, with the same boolean-or-options test.
        if (referencesProvider is null ||
            !referencesProvider.IsValue && referencesProvider.Bool == false)
        {
            return;
        }

        try
        {
            locations = await LanguageClient.TextDocument.RequestDocumentHighlight(
                new DocumentHighlightParams
                {
                    TextDocument = Document.FileName!,
                    Position = new OmniSharp.Extensions.LanguageServer.Protocol.Models.Position(position.Y, position.X),
                },
                cancellationToken);
        }
        catch (OmniSharp.Extensions.JsonRpc.Server.RequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }

        if (locations is null)
        {
            return;
        }

        // Highlights hold only ranges and no file, because they all belong to this document.
        foreach (var item in locations.Select(x =>
            x.Range.LspRangeToRange()))
        {
            references.Add(item);
        }
    }

    protected async Task FindReferencesInAllDocumentsAsync(
        Point position,
        IRangeList references,
        CancellationToken cancellationToken)
    {
        LocationContainer? locations = null;

        if (LanguageClient is null || Document is null)
        {
            return;
        }

        BooleanOr<ReferenceRegistrationOptions.StaticOptions>? referencesProvider =
            LanguageClient.ServerSettings?.Capabilities?.ReferencesProvider;

        if (referencesProvider is null ||
            (!referencesProvider.IsValue && referencesProvider.Bool == false))
        {
            return;
        }

        try
        {
            // IncludeDeclaration asks the server to include the declaration among the references.
            locations = await LanguageClient.TextDocument.RequestReferences(
                new ReferenceParams
                {
                    TextDocument = Document.FileName!,
                    Position = new OmniSharp.Extensions.LanguageServer.Protocol.Models.Position(position.Y, position.X),
                    Context = new ReferenceContext
                    {
                        IncludeDeclaration = true,
                    },
                },
                cancellationToken);
        }
        catch (OmniSharp.Extensions.JsonRpc.Server.RequestException)
        {
        }
        catch (OperationCanceledException)
        {
        }

        if (locations is null)
        {
            return;
        }

        // Each location is converted along with its source line from GetLocationSourceText.
        foreach (var item in locations.Select(x => x.LspLocationToFileRange(GetLocationSourceText(x))))
        {
            references.Add(item);
        }
    }

    /// <summary>
    /// Same capability test as OutlineAsync without requiring a document, so Outline can choose
    /// early whether to fall back.
    /// </summary>
    private bool SupportsOutlining()
    {
        if (LanguageClient is null)
            return false;

        var foldingRangeProvider = LanguageClient.ServerSettings?.Capabilities?.FoldingRangeProvider;

        if (foldingRangeProvider is null ||
            (!foldingRangeProvider.IsValue && foldingRangeProvider.Bool == false))
        {
            return false;
        }

        return true;
    }

    private LspDocument? UpdateDocumentCore()
    {
        // Without a file name or a client nothing is sent, and the cached document becomes null.
        var fileName = GetFileName();
        if (fileName is null)
            return null;
        var client = LanguageClient;
        if (client is null)
            return null;

        // didOpen goes out once per file until Prepare resets the flag; it carries the whole text
        // and the workspace's language id.
        if (!opened)
        {
            opened = true;
            client.TextDocument.DidOpenTextDocument(
                new DidOpenTextDocumentParams
                {
                    TextDocument = new TextDocumentItem
                    {
                        Uri = DocumentUri.FromFileSystemPath(fileName),

                        // The name of the programming language.
                        LanguageId = Workspace.LanguageID,

                        // The current text document content.
                        Text = GetDocumentText(),

                        // The version number of this document (it will strictly increase after each change, including undo/redo).
                        Version = 0,
                    },
                });
        }

        // A whole-text change is sent on every call, even right after didOpen; an event holding
        // only Text with no range replaces the entire document on the server, and the version
        // stays 0.
        client.TextDocument.DidChangeTextDocument(
            new DidChangeTextDocumentParams
            {
                TextDocument = new OptionalVersionedTextDocumentIdentifier
                {
                    Uri = DocumentUri.FromFileSystemPath(fileName),
                    Version = 0,
                },
                ContentChanges = new[]
                {
                    new TextDocumentContentChangeEvent
                    {
                        Text = GetDocumentText(),
                    },
                },
            });

        // Each call wraps the file name, client and current string list in a new document object.
        return new LspDocument(fileName, client, Strings);
    }
}
