#nullable disable
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;

using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;

using AC = Veldevik.Syntax.Parsers.Roslyn.CodeCompletion;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Classification;
using Microsoft.CodeAnalysis.CodeActions;
using Microsoft.CodeAnalysis.CodeFixes;
using Microsoft.CodeAnalysis.Completion;
using Microsoft.CodeAnalysis.Differencing;
using Microsoft.CodeAnalysis.FindSymbols;
using Microsoft.CodeAnalysis.Text;

using RoslynSyntaxTree = Microsoft.CodeAnalysis.SyntaxTree;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// Represents the parser object which allows different Visual Studio and third-party
    /// extensions to provide different services such as intellisense, tooltips, find definition etc.
    /// </summary>
    public class RoslynParser : SyntaxParser
    {
        /// <summary>
        /// Holds the per-line coloring tokens. It is created once in the constructor through the
        /// overridable CreateTokenizer and emptied whenever FileName changes.
        /// </summary>
        private Tokenizer tokenizer;

        /// <summary>
        /// One cancellation source per kind of background work: a reparse run, completion,
        /// reference search and code-action lookup. StopParsing cancels each non-null source and
        /// sets the field to null, so the next request of that kind starts with a fresh source.
        /// </summary>
        private CancellationTokenSource parseTokenSource;
        private CancellationTokenSource completionTokenSource;
        private CancellationTokenSource referenceTokenSource;
        private CancellationTokenSource codeActionTokenSource;

        /// <summary>
        /// Results of the last semantic pass, read by GetSyntaxErrors, Outline, GetContentDividers
        /// and GetStructureGuideLines. A cache is null when its option was off during that pass,
        /// and each one is only read or replaced under its matching sync object below.
        /// </summary>
        private ISyntaxErrors cachedErrors;
        private IList<IRange> cachedOutlineRanges;
        private IList<int> cachedDividers;
        private RangeList cachedGuideLines;
        /// <summary>
        /// Set while UpdateDocument is pushing text into Roslyn, so that a nested call on the same
        /// thread returns the existing document instead of starting a second update.
        /// </summary>
        private bool updateInProgress;
        private string projectName;
        /// <summary>
        /// Set form of SuppressedDiagnostics, rebuilt whenever that array is assigned, so
        /// GetSyntaxErrorsInternal can test each diagnostic id quickly; null means nothing is
        /// suppressed.
        /// </summary>
        private HashSet<string> suppressedDiagnosticsHashSet;
        private string[] suppressedDiagnostics;
        /// <summary>
        /// A separate lock for each cache, so the four analyses that ParseSemanticAsync runs in
        /// parallel can each replace their own result without waiting on one another.
        /// </summary>
        private object cachedErrorsSync = new object();
        private object cachedOutlineRangesSync = new object();
        private object cachedDividersSync = new object();
        private object cachedGuideLinesSync = new object();
        /// <summary>
        /// Serializes UpdateDocument so that two threads cannot add or replace the Roslyn document
        /// at the same time.
        /// </summary>
        private object updateDocumentSync = new object();

        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynParser"/> class.
        /// </summary>
        /// <param name="roslynSolution">Roslyn solution.</param>
        public RoslynParser(IRoslynSolution roslynSolution)
        {
            // Stored first because CreateRepository hands this solution to the repository it
            // builds later.
            RoslynSolution = roslynSolution;

            // CreateTokenizer is virtual and runs inside this constructor, so an override executes
            // before any derived constructor body has run.
            tokenizer = CreateTokenizer();

            // The container mirrors the editor text; UpdateDocument checks its Changed flag to
            // decide whether the Roslyn document must be refreshed.
            SourceTextContainer = new();

            Delimiters = ParserConsts.DefaultDelimiters.ToCharArray();
        }

        /// <inheritdoc/>
        [Browsable(false)]
        public IRoslynRepository? Repository => CompletionRepository as IRoslynRepository;

        /// <summary>
        /// Gets or sets project name for Roslyn parser.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string? ProjectName
        {
            get
            {
                return projectName;
            }

            set
            {
                // Only a real change is forwarded. When no repository exists yet the value is just
                // stored, and CreateRepository copies it into the repository once one is created.
                if (projectName != value)
                {
                    projectName = value;
                    if (HasCompletionRepository)
                        Repository!.ProjectName = value;
                }
            }
        }

        /// <inheritdoc/>
        public override string? FileName
        {
            get
            {
                return base.FileName;
            }

            set
            {
                // Switching to another file drops the Roslyn document registered under the old
                // name before the new name is stored.
                if (FileName != value)
                {
                    if (HasCompletionRepository &&
                        Repository!.DocumentId != null)
                        Repository!.RemoveDocument();

                    // Old color tokens belong to the previous text, so they are discarded; marking
                    // the container changed makes the next UpdateDocument push the text again.
                    tokenizer.Clear();
                    SourceTextContainer.Changed = true;

                    base.FileName = value;
                }
            }
        }

        /// <inheritdoc/>
        public override IStringList? Strings
        {
            set
            {
                // Replacing the line list also reloads the container, so the Roslyn document
                // follows the new lines on the next UpdateDocument.
                if (Strings != value)
                {
                    base.Strings = value;
                    SetSourceText(value);
                }
            }

            get
            {
                return base.Strings;
            }
        }

        /// <summary>
        /// Gets or sets source text container.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public RoslynTextContainer SourceTextContainer { get; set; }

        /// <summary>
        /// Gets or sets the list of suppressed compiler diagnostics.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string[]? SuppressedDiagnostics
        {
            get
            {
                return suppressedDiagnostics;
            }

            set
            {
                suppressedDiagnostics = value;
                // Assigning null clears suppression; duplicate ids in the array collapse into one
                // set entry.
                suppressedDiagnosticsHashSet = suppressedDiagnostics != null ?
                    new HashSet<string>(suppressedDiagnostics) : null;
            }
        }

        /// <summary>
        /// Gets or sets Roslyn solution.
        /// </summary>
        protected IRoslynSolution RoslynSolution { get; set; }

        /// <summary>
        /// Gets or sets Roslyn source text.
        /// </summary>
        [Obsolete]
        protected SourceText SourceText
        {
            get
            {
                // Reads straight from the container, which is what UpdateDocument sends to Roslyn.
                return SourceTextContainer.CurrentText;
            }

            set
            {
                // A null value is stored as empty text rather than clearing the container.
                SourceTextContainer.UpdateText(value != null ? value.ToString() : string.Empty);
            }
        }

        /// <inheritdoc/>
        public override void Prepare(
            string? fileName,
            IStringList lines,
            ISyntaxTree syntaxTree,
            bool useThread,
            PrepareReason reason = PrepareReason.Default)
        {
            base.Prepare(fileName, lines, syntaxTree, useThread, reason);

            // Runs after the base preparation, so the container receives the lines passed in here.
            SetSourceText(lines);
        }

        /// <inheritdoc/>
        public override void StartParsing(string? fileName, int first, int last)
        {
            base.StartParsing(fileName, first, last);

            // Classifies more lines only if an earlier full parse left tokens and the requested
            // last line is not yet covered. For example, with 40 line slots filled and last = 55,
            // the document is synced and lines from 40 onward are classified synchronously.
            if (tokenizer.Initialized && !tokenizer.AlreadyParsed(last))
            {
                var document = UpdateDocument();

                // The document is null when the repository has none yet; in that case coloring
                // waits for a later parse.
                if (document != null)
                    tokenizer.EnsureParsed(document, last);
            }
        }

        /// <inheritdoc/>
        public override bool IsCodeCompletionChar(char ch, byte style, ref int interval)
        {
            // The base decides whether the character triggers completion at all; this override
            // only adjusts the delay before completion opens.
            bool result = base.IsCodeCompletionChar(ch, style, ref interval);

            if (result)
            {
                switch (GetCompletionType(ch))
                {
                    // Name-like and parameter triggers wait the standard delay. Completion types
                    // not listed here keep whatever interval the base set.
                    case CodeCompletionType.Name:
                    case CodeCompletionType.Parameters:
                    case CodeCompletionType.LocalsName:
                    case CodeCompletionType.GenericTypeDeclaration:
                        interval = ParserConsts.DefaultCodeCompletionDelay;
                        break;
                    case CodeCompletionType.DotName:
                        // A dot can open completion at once when the immediate-while-typing
                        // setting is on; otherwise it waits the standard delay.
                        interval = ParserConsts.ImmediateCodeCompletionWhileTyping ?
                            0 : ParserConsts.DefaultCodeCompletionDelay;
                        break;
                }
            }

            return result;
        }

        /// <summary>
        /// Executes code completion request.
        /// </summary>
        /// <param name="position">Text position where request for code completion was issued.</param>
        /// <param name="e">Event arguments.</param>
        /// <param name="cancellationToken">Token used for cancellation requests.</param>
        /// <param name="async">Whether should be executed asynchronously.</param>
        public virtual async void DoCodeCompletion(
            Point position,
            CodeCompletionArgs e,
            CancellationToken cancellationToken,
            bool async)
        {
            try
            {
                // The completion type is worked out again from the arguments; None returns before
                // the repository is touched.
                e.CompletionType = GetCompletionType(e);

                if (e.CompletionType == CodeCompletionType.None)
                    return;

                // The caller can ask for the Roslyn document to be synced first so completion sees
                // text typed since the last update.
                if (e.NeedReparse)
                    UpdateDocument();

                // Kept so that after the repository runs, the code can tell whether it moved the
                // start of the word being completed.
                var startPos = e.StartPosition;

                // The async path returns to the caller at the await. The other path blocks the
                // calling thread until the repository finishes or the token is cancelled, and the
                // cancellation is caught.
                if (async)
                {
                    try
                    {
                        await Repository!.CodeCompletionAsync(position, e, cancellationToken);
                    }
                    catch (OperationCanceledException)
                    {
                        // Ignoring cancellation requests.
                    }
                }
                else
                {
                    try
                    {
                        Repository!.CodeCompletionAsync(position, e, cancellationToken).Wait(cancellationToken);
                    }
                    catch (OperationCanceledException)
                    {
                        // Ignoring cancellation requests.
                    }
                }

                // Adjusts the result for each completion type: which provider is shown, how its
                // list is displayed and how long to wait before showing it.
                switch (e.CompletionType)
                {
                    case CodeCompletionType.GenericName:
                        // A generic-name request shows code snippets instead of the repository's
                        // list, with no delay.
                        e.Provider = CodeSnippets;
                        e.Interval = 0;
                        break;

                    case CodeCompletionType.XmlDoc:
                    case CodeCompletionType.Type:
                        e.Interval = 0;
                        break;

                    case CodeCompletionType.Name:
                    case CodeCompletionType.DotName:
                    case CodeCompletionType.LocalsName:
                        // Member lists show descriptions and hide result and qualifier columns.
                        if (e.Provider is IListMembers members)
                        {
                            members.ShowDescriptions = true;
                            members.ShowResults = false;
                            members.ShowQualifiers = false;

                            if (e.CompletionType == CodeCompletionType.Name && !string.IsNullOrEmpty(e.CompletionName))
                            {
                                // We use popular behavior of code completion. If the first several characters typed are
                                // the same of virtually all list items, then pick the first item.
                                int index = 0;
                                // Looks up the typed prefix in the list; index receives the
                                // matching item only when FindMember succeeds.
                                if (members.Count > 0 && FindMember(e.CompletionName, members, out index))
                                {
                                    // The match is selected only if the list already has a
                                    // selection or the repository moved the start position, so a
                                    // list that opens with nothing selected stays that way.
                                    if (members.SelIndex >= 0 || !e.StartPosition.Equals(startPos))
                                        e.SelIndex = index;
                                }
                            }
                        }

                        // A non-alphanumeric key such as '.' adds the standard delay; a letter or
                        // digit shows the list at once.
                        e.Interval = IsDelimiterCodeCompletionChar(e.KeyChar) ? SyntaxConsts.DefaultCompletionDelay : 0;
                        break;

                    case CodeCompletionType.Parameters:
                        // Parameter lists show the parameter signature and hide qualifiers.
                        if (e.Provider is IListMembers list)
                        {
                            list.ShowParams = true;
                            list.ShowQualifiers = false;
                        }

                        // Opens at once when there was no key press (KeyChar is 0), and after the
                        // standard delay when a key triggered it.
                        e.Interval = e.KeyChar != 0 ? SyntaxConsts.DefaultCompletionDelay : 0;
                        break;

                    default:
                        e.Interval = SyntaxConsts.DefaultCompletionDelay;
                        break;
                }

                // Nothing is shown for a missing or empty provider, even when the repository ran
                // successfully.
                e.NeedShow = e.Provider != null && e.Provider.Count > 0;

                // The listener is told only when there is something to show and the caller asked
                // for notification.
                if (e.NeedShow && e.Notify)
                    Notify(e);
            }
            catch (OperationCanceledException)
            {
                // Ignoring.
            }
        }

        /// <inheritdoc/>
        public override int ParseText(int state, int line, string str, ref StringItemInfo[]? colorData)
        {
            // Empty lines are skipped, and the lexer state always passes through unchanged because
            // colors come from the tokenizer, not from state carried between lines.
            if (string.IsNullOrEmpty(str))
                return state;

            // Until the first classification has filled the tokenizer, colorData is left exactly
            // as it came in.
            if (tokenizer.Initialized)
                tokenizer.ParseText(line, ref colorData);

            return state;
        }

        /// <inheritdoc/>
        public override ICodeCompletionRepository CreateRepository()
        {
            // The new repository receives the parser, the solution and the current project name,
            // so a name set before the repository existed still takes effect.
            return new AC.RoslynRepository(this, RoslynSolution, true)
            {
                ProjectName = ProjectName,
            };
        }

        /// <summary>
        /// Reparses the syntax asynchronously.
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="first">First parsed line.</param>
        /// <param name="last">Last parsed line.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        public virtual async Task ParseSyntaxAsync(Document document, int first, int last, CancellationToken cancellationToken)
        {
            // ConfigureAwait(false) lets the work continue on a pool thread instead of returning
            // to the editor's context.
            await tokenizer.ParsedAsync(document, first, last, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Reparses the elements with semantic meaning such as error tagging.
        /// </summary>
        /// <param name="document">The document.</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        public virtual async Task ParseSemanticAsync(Document document, CancellationToken cancellationToken)
        {
            // Skip unneeded parsing which could be CPU and memory expensive.
            if (((Options & (SyntaxOptions.Outline | SyntaxOptions.SyntaxErrors |
                 SyntaxOptions.RenderGuideLines)) == 0) && !SupportsContentDividers())
                return;

            // This point is reached only when at least one of outline, syntax errors, guide lines
            // or content dividers is wanted.
            var text = await document.GetTextAsync(cancellationToken).ConfigureAwait(false);

            if (text == null)
                return;

            // Checked between the awaits so a run cancelled while the text was loading does not go
            // on to build the syntax tree.
            cancellationToken.ThrowIfCancellationRequested();

            var tree = await document.GetSyntaxTreeAsync(cancellationToken).ConfigureAwait(false);

            if (tree != null)
            {
                // The four analyses run in parallel on pool threads. Each checks its own option,
                // and each writes only its own cache under its own lock, so a disabled feature has
                // its cache reset to null in the same pass. The token given to Task.Run only stops
                // tasks that have not started; DoGetSyntaxErrors also checks it while it works.
                await Task.WhenAll(
                    Task.Run(() => DoOutline(text, tree), cancellationToken),
                    Task.Run(() => DoProcessDividers(text, tree), cancellationToken),
                    Task.Run(() => DoProcessGuideLines(text, tree), cancellationToken),
                    Task.Run(() => DoGetSyntaxErrors(document, text, cancellationToken), cancellationToken))
                    .ConfigureAwait(false);
            }
        }

        /// <inheritdoc/>
        public override void ReparseText(bool useThread, int first, int last)
        {
            // The document is synced on the calling thread; the parse itself starts in the async
            // void method below. This method returns before parsing finishes, whatever useThread
            // is.
            var document = UpdateDocument();

            if (document == null)
                return;

            ReparseTextAsync(document, first, last);
        }

        /// <inheritdoc/>
        public override void ReparseText()
        {
            // The range 0 to int.MaxValue requests the whole document; ParsedAsync narrows it to a
            // look-ahead window.
            ReparseText(false, 0, int.MaxValue);
        }

        /// <summary>
        /// Forces reparsing of the text.
        /// </summary>
        /// <param name="withSemantic">If <c>true</c> performs parsing using semantic mode
        /// (more accurate but slow). <c>False</c> uses syntax mode (less accurate but fast).</param>
        public virtual void ForceReparseText(bool withSemantic = true)
        {
            var document = UpdateDocument();
            if (document == null)
                return;

            // Both passes block the caller until they finish, and no token can cancel them.
            ParseSyntaxAsync(document, 0, int.MaxValue, CancellationToken.None).Wait();

            if (withSemantic)
                ParseSemanticAsync(document!, CancellationToken.None).Wait();

            // The first event flag is true and the second follows withSemantic, so listeners can
            // tell which passes ran.
            if ((Options & SyntaxOptions.NotifyParseEvents) != 0)
            {
                Notify(new SyntaxParserEventArgs(true, withSemantic, 0, int.MaxValue));
            }
        }

        /// <summary>
        /// Forces async reparsing of the text.
        /// </summary>
        /// <param name="withSemantic">If <c>true</c> performs parsing using semantic mode
        /// (more accurate but slow). <c>False</c> uses syntax mode (less accurate but fast).</param>
        /// <param name="cancellationToken">The cancellation token.</param>
        public virtual async Task ForceReparseTextAsync(bool withSemantic, CancellationToken cancellationToken)
        {
            try
            {
                var document = UpdateDocument();
                if (document == null)
                    return;

                // Same sequence as ForceReparseText, but awaited and cancellable. A cancellation
                // at any step ends the method quietly without a notification.
                await ParseSyntaxAsync(document, 0, int.MaxValue, cancellationToken);

                if (withSemantic)
                    await ParseSemanticAsync(document, cancellationToken);

                if ((Options & SyntaxOptions.NotifyParseEvents) != 0)
                {
                    Notify(new SyntaxParserEventArgs(true, withSemantic, 0, int.MaxValue));
                }
            }
            catch (OperationCanceledException)
            {
                // Ignoring cancellation requests.
            }
        }

        /// <inheritdoc/>
        public override void StopParsing()
        {
            base.StopParsing();

            // Each source is copied to a local before use, so the field can be nulled right after
            // Cancel.
            var source = parseTokenSource;
            if (source != null)
            {
                source.Cancel();
                parseTokenSource = null;
            }

            source = referenceTokenSource;

            if (source != null)
            {
                source.Cancel();
                referenceTokenSource = null;
            }

            source = completionTokenSource;

            if (source != null)
            {
                source.Cancel();
                completionTokenSource = null;
            }

            source = codeActionTokenSource;

            if (source != null)
            {
                source.Cancel();
                codeActionTokenSource = null;
            }
        }

        /// <inheritdoc/>
        public override void ReparseText(bool useThread)
        {
            // A StopParseException is swallowed only on the threaded path; on the direct path it
            // reaches the caller.
            if (useThread)
            {
                try
                {
                    ReparseText();
                }
                catch (StopParseException)
                {
                    // Treating as successful call.
                }
            }
            else
                ReparseText();
        }

        /// <inheritdoc/>
        public override void OnTextChanged(ITextUndo operation)
        {
            // Edits go into the container instead of straight into Roslyn; the Roslyn document
            // catches up the next time UpdateDocument runs.
            SourceTextContainer.OnTextChanged(this, operation);
        }

        /// <summary>
        /// Finds declaration of the symbol at the specified text position.
        /// </summary>
        /// <param name="text">Text where cursor is located.</param>
        /// <param name="position">Text position.</param>
        /// <returns>Symbol information.</returns>
        public override object? FindDeclaration(string text, Point position)
        {
            // The text argument is not used; the lookup runs on the repository's current semantic
            // model at the given position.
            return Repository!.FindDeclaration(Repository.Model!, position, true);
        }

        /// <inheritdoc/>
        public override SymbolLocation? FindDeclaration(Point position, bool includeNonSource = false)
        {
            // Returns the first source-file location of the declared symbol. When the symbol has
            // no source location, the result is null unless includeNonSource is set; in that case
            // the location carries only the Symbol, with file and position left at their defaults.
            SymbolLocation location = new SymbolLocation();

            var model = Repository!.Model!;

            var declaration = Repository.FindDeclaration(model, position, true);

            if (declaration != null)
            {
                var currentTree = model.SyntaxTree;

                location.Symbol = declaration;

                foreach (var symbolLocation in declaration.Locations)
                {
                    if (symbolLocation.Kind == LocationKind.SourceFile)
                    {
                        var otherTree = symbolLocation.SourceTree!;
                        var text = otherTree.GetText();
                        // Offsets inside the current tree are converted by the repository; offsets
                        // in other trees use the plain line table of that tree's text.
                        var otherDocument = otherTree != currentTree;
                        var point = GetPositionFromPos(text, symbolLocation.SourceSpan.Start, otherDocument);

                        location.FileName = symbolLocation.SourceTree!.FilePath;
                        location.Column = point.X;
                        location.Line = point.Y;
                        return location;
                    }
                }

                if (includeNonSource)
                    return location;
            }

            return null;
        }

        /// <inheritdoc/>
        public override async Task<int> FindReferencesAsync(Point position, IRangeList references, bool allDocuments, CancellationToken cancellationToken)
        {
            try
            {
                // Found ranges are appended without clearing, so the returned count also includes
                // entries the list already held.
                var result = await FindReferencesAsync(position, allDocuments, cancellationToken);

                if (result != null)
                {
                    foreach (var reference in result)
                    {
                        references.Add(reference);
                    }
                }

                return references.Count;
            }
            catch (OperationCanceledException)
            {
                // A cancelled search reports 0 even if the list already held entries.
                return 0;
            }
        }

        /// <inheritdoc/>
        public override int FindReferences(Point position, IRangeList references, bool allDocuments = false)
        {
            try
            {
                // Blocks on .Result; the inner search turns its own cancellation into a null
                // result, which adds nothing.
                var result = FindReferencesAsync(position, allDocuments, CancellationToken.None).Result;

                if (result != null)
                {
                    foreach (var reference in result)
                    {
                        references.Add(reference);
                    }
                }

                return references.Count;
            }
            catch (OperationCanceledException)
            {
                return 0;
            }
        }

        /// <inheritdoc/>
        public override int FindImplementations(Point position, IRangeList references, bool allDocuments = true)
        {
            // Blocks the caller; ranges are appended to whatever the list already holds, and the
            // returned count is the list's total size.
            var result = AsyncFindImplementations(position, CancellationToken.None, allDocuments).Result;

            if (result != null)
            {
                foreach (var reference in result)
                {
                    references.Add(reference);
                }
            }

            return references.Count;
        }

        /// <inheritdoc/>
        public override async Task FindReferencesAsync(Point position, CancellationToken cancellationToken = default)
        {
            // A call without a token shares referenceTokenSource, so it cancels any earlier search
            // that used it.
            if (cancellationToken == default)
            {
                if (referenceTokenSource != null)
                    referenceTokenSource.Cancel();

                referenceTokenSource = new CancellationTokenSource();
                cancellationToken = referenceTokenSource.Token;
            }

            // The base class does the search with the token chosen above.
            await base.FindReferencesAsync(position, cancellationToken);
        }

        /// <inheritdoc/>
        public override async void FindReferences(Point position)
        {
            // Each highlight request cancels the previous one, so only the latest caret position
            // ends up highlighted.
            if (referenceTokenSource != null)
                referenceTokenSource.Cancel();

            referenceTokenSource = new CancellationTokenSource();
            var cancellationToken = referenceTokenSource.Token;

            try
            {
                var references = await FindReferencesAsync(position, false, cancellationToken);

                // Checked after the await because a newer request may have cancelled this one
                // while it ran.
                if (cancellationToken.IsCancellationRequested)
                    return;

                // Only the current document is searched, since allDocuments is false here.
                if (references != null)
                    Notify(new HighlightReferencesEventArgs(references, position));
            }
            catch (OperationCanceledException)
            {
                // Ignoring cancellation requests.
            }
        }

        /// <inheritdoc/>
        public override int GetContentDividers(IList<int> dividers)
        {
            lock (cachedDividersSync)
            {
                // The output list is cleared even when no dividers are cached, so in that case it
                // comes back empty with a count of 0.
                dividers.Clear();

                if (cachedDividers != null)
                {
                    foreach (int location in cachedDividers)
                    {
                        dividers.Add(location);
                    }
                }
            }

            return dividers.Count;
        }

        /// <inheritdoc/>
        public override IRange? GetRangeAt(Point position)
        {
            // Range and statement lookups go to the repository; it is expected to exist, since
            // these calls use the null-forgiving operator.
            return Repository!.GetRangeAt(position);
        }

        /// <inheritdoc/>
        public override IRange? GetDeclarationAt(Point position)
        {
            return Repository!.GetDeclarationAt(position);
        }

        /// <inheritdoc/>
        public override IRange? GetActiveStatementAt(Point position)
        {
            return Repository!.GetBreakpointStatementAtPosition(position);
        }

        /// <inheritdoc/>
        public override IRange? GetRangeAt(Point position, IList<IRange> ranges)
        {
            return Repository!.GetRangeAt(position, ranges);
        }

        /// <inheritdoc/>
        public override int Outline(IList<IRange> ranges)
        {
            lock (cachedOutlineRangesSync)
            {
                // Unlike GetContentDividers, this leaves the caller's list untouched and returns 0
                // when outlining produced no cache.
                if (cachedOutlineRanges != null)
                {
                    ranges.Clear();
                    foreach (IRange range in cachedOutlineRanges)
                    {
                        ranges.Add(range);
                    }

                    return ranges.Count;
                }
            }

            return 0;
        }

        /// <inheritdoc/>
        public override void ResetOptions()
        {
            // Resets to the plain default options; ShouldSerializeOptions below compares against
            // that default plus RenderGuideLines.
            Options = ParserConsts.DefaultSyntaxOptions;
        }

        /// <inheritdoc/>
        public override CodeCompletionType GetCompletionType(char ch)
        {
            switch (ch)
            {
                // '.' opens member lists, '(' and ',' open parameter info, and '<' opens generic
                // type completion.
                case '.': return CodeCompletionType.DotName;

                case '(':
                case ',':
                    return CodeCompletionType.Parameters;
                case '<': return CodeCompletionType.GenericTypeDeclaration;
            }

            // Any other character in CodeCompletionChars also opens a member list; anything else
            // is decided by the base class.
            if (Array.IndexOf(CodeCompletionChars, ch) >= 0)
                return CodeCompletionType.DotName;

            return base.GetCompletionType(ch);
        }

        /// <inheritdoc/>
        public override void CodeCompletion(string text, StringItemInfo[]? textData, Point position, CodeCompletionArgs e)
        {
            // A new request cancels the one still running, so only the latest keystroke gets
            // results.
            if (completionTokenSource != null)
                completionTokenSource.Cancel();

            completionTokenSource = new CancellationTokenSource();

            e.CompletionType = GetCompletionType(e);

            // An Instance request runs two passes: first a type list, then parameter info, each
            // with its own token.
            if (e.CompletionType == CodeCompletionType.Instance)
            {
                e.CompletionType = CodeCompletionType.Type;
                DoCodeCompletion(position, e, completionTokenSource.Token, e.AllowAsync);

                // The field now refers to the second source, so a later call or StopParsing
                // cancels the parameter pass.
                completionTokenSource = new CancellationTokenSource();

                // Results of the type pass are cleared so the parameter pass starts from empty
                // arguments.
                e.Provider = null;
                e.NeedShow = false;
                e.Handled = false;
                e.CompletionType = CodeCompletionType.Parameters;

                DoCodeCompletion(position, e, completionTokenSource.Token, e.AllowAsync);
                return;
            }

            DoCodeCompletion(position, e, completionTokenSource.Token, e.AllowAsync);
        }

        /// <inheritdoc/>
        public override int GetSyntaxErrors(IList<ISyntaxError> errors)
        {
            lock (cachedErrorsSync)
            {
                // As with Outline, the caller's list is cleared only when a cache exists;
                // otherwise it is left as is and 0 is returned.
                if (cachedErrors != null)
                {
                    errors.Clear();

                    foreach (var item in cachedErrors)
                    {
                        errors.Add(item);
                    }

                    return errors.Count;
                }
            }

            return 0;
        }

        /// <inheritdoc/>
        public override bool SmartFormat(ref Point pos, bool useSpaces, int spacesInTab, ITextUndoList operations, string key)
        {
            // The document is synced first so formatting works on the text currently in the
            // editor.
            UpdateDocument();

            bool res = Repository!.SmartFormat(ref pos, useSpaces, spacesInTab, operations);
            return res;
        }

        /// <inheritdoc/>
        public override bool SmartFormat(
            ref Point start, ref Point end, bool useSpaces, int spacesInTab, bool extended, ITextUndoList operations)
        {
            UpdateDocument();

            bool res = Repository!.SmartFormat(ref start, ref end, useSpaces, spacesInTab, extended, operations);
            return res;
        }

        /// <inheritdoc/>
        public override string GetSmartIndentString(int index, bool autoIndent, bool useSpaces, int spacesInTab)
        {
            // Indentation needs the same up-to-date document as formatting.
            UpdateDocument();

            return Repository!.GetSmartIndent(index, autoIndent, useSpaces, spacesInTab);
        }

        /// <inheritdoc/>
        public override bool ProcessAutoComplete(string text, Point position, out string code)
        {
            // Returns the documentation-comment prefix of the language. When it is empty, the
            // XML-comment continuation below is skipped.
            string comment = Repository!.GetXmlComment();

            // Applies only when the line begins with the prefix, ignoring leading whitespace.
            if (comment != string.Empty && IsCommentStartAt(text, comment))
            {
                // The comment is continued on the next line if the caret is not just after a line
                // consisting of only the prefix, or if the next line is not blank, or if the line
                // two below starts another documentation comment. For example, Enter after "///
                // Gets the value" continues the comment, while Enter after a bare "///" with a
                // blank line below goes to the repository.
                if (!IsCommentEndAt(text, comment, position.X) || (Strings != null &&
                    position.Y + 1 < Strings.Count && !string.IsNullOrWhiteSpace(Strings[position.Y + 1])) ||
                    (Strings != null && position.Y + 2 < Strings.Count && IsCommentStartAt(Strings[position.Y + 2], comment)))
                {
                    // Inserts a line break, the prefix and one space, ready for the next line of
                    // text.
                    code = "\r\n" + comment + " ";
                    return true;
                }
            }

            return Repository.ProcessAutoComplete(text, position, out code);
        }

        /// <inheritdoc/>
        public override bool ProcessSnippetBody(string text, Point position, out string code)
        {
            return Repository!.ProcessSnippetBody(text, position, out code);
        }

        /// <inheritdoc/>
        public override void PositionChanged(int x, int y, int deltaX, int deltaY)
        {
            base.PositionChanged(x, y, deltaX, deltaY);
            // The character now at the edit position decides, through TokenList.IsStopChar,
            // whether a token ending right there grows to cover the new text.
            tokenizer.PositionChanged(x, y, deltaX, deltaY, GetCurrentChar(x, y));
        }

        /// <inheritdoc/>
        public override async Task<IList<ICodeFix>> GetCodeFixesAsync(ISyntaxError error, bool allDocuments, CancellationToken cancellationToken)
        {
            var obj = await Repository!.GetCodeFixesAsync(error, allDocuments, cancellationToken);

            return obj;
        }

        /// <inheritdoc/>
        public override async Task<IList<ICodeRefactor>> GetCodeRefactorsAsync(Point startPos, Point endPos, bool allDocuments, CancellationToken cancellationToken)
        {
            var obj = await Repository!.GetCodeRefactorsAsync(startPos, endPos, allDocuments, cancellationToken);

            return obj;
        }

        /// <inheritdoc/>
        public override async void FindCodeActions(Point position, Point startPos, Point endPos, ISyntaxError? error, bool allDocuments = false)
        {
            // A new lookup cancels the previous one, so only the latest caret position raises a
            // notification.
            if (codeActionTokenSource != null)
                codeActionTokenSource.Cancel();

            codeActionTokenSource = new CancellationTokenSource();
            var cancellationToken = codeActionTokenSource.Token;

            try
            {
                bool hasFixes = false;

                // Code fixes are checked only when an error is given; refactorings are always
                // checked.
                if (error != null)
                {
                    hasFixes = await Repository!.HasCodeFixesAsync(error, allDocuments, cancellationToken);

                    if (cancellationToken.IsCancellationRequested)
                        return;
                }

                // When the selection start has a negative X, the caret position is used as the
                // start of the refactoring range.
                if (startPos.X < 0 || startPos.X < 0)
                    startPos = position;

                var hasRefactors = await Repository!.HasCodeRefactorsAsync(startPos, endPos, allDocuments, cancellationToken);

                if (cancellationToken.IsCancellationRequested)
                    return;

                // The listener is told only when at least one fix or refactoring is available.
                if (hasFixes || hasRefactors)
                    Notify(new CodeActionEventArgs(position, startPos, endPos, error, hasFixes, hasRefactors));
            }
            catch (OperationCanceledException)
            {
                // Ignoring cancellation requests.
            }
        }

        /// <inheritdoc/>
        public override async Task<bool> HasCodeFixesAsync(ISyntaxError error, bool allDocuments = false, CancellationToken cancellationToken = default)
        {
            var res = await Repository!.HasCodeFixesAsync(error, allDocuments, cancellationToken);
            return res;
        }

        /// <inheritdoc/>
        public override async Task<bool> HasCodeRefactorsAsync(Point startPos, Point endPos, bool allDocuments = false, CancellationToken cancellationToken = default)
        {
            var res = await Repository!.HasCodeRefactorsAsync(startPos, endPos, allDocuments, cancellationToken);
            return res;
        }

        /// <inheritdoc/>
        public override bool SupportsAsyncParsing()
        {
            return true;
        }

        /// <inheritdoc/>
        public override bool SupportsTextChanges()
        {
            return true;
        }

        /// <inheritdoc/>
        public override void ResetParseInterval()
        {
            // Kept in step with ShouldSerializeParseInterval, so the reset value and the value
            // treated as default are the same.
            ParseInterval = ParserConsts.DefaultSyntaxInterval;
        }

        /// <inheritdoc/>
        public override bool ShouldSerializeParseInterval()
        {
            return ParseInterval != ParserConsts.DefaultSyntaxInterval;
        }

        /// <inheritdoc/>
        public override bool LoadFile(string fileName, Encoding encoding)
        {
            // Setting FileName first drops the old document and its tokens before the base loads
            // the new text.
            FileName = fileName;
            return base.LoadFile(fileName, encoding);
        }

        /// <inheritdoc/>
        public override bool ShouldSerializeOptions()
        {
            // Options are saved only when they differ from the default plus RenderGuideLines.
            return Options != (ParserConsts.DefaultSyntaxOptions | SyntaxOptions.RenderGuideLines);
        }

        /// <inheritdoc/>
        public override int GetStructureGuideLines(IList<IRange> guideLines)
        {
            // Cleared outside the lock, so when no guide lines are cached the result is an empty
            // list and 0.
            guideLines.Clear();

            lock (cachedGuideLinesSync)
            {
                cachedGuideLines?.GetRanges(guideLines);
            }

            return guideLines.Count;
        }

        /// <summary>
        /// Returns <c>true</c> if specified character is delimiter (stop) auto-completion character,
        /// <c>false</c> otherwise.
        /// </summary>
        /// <param name="ch">Tested character.</param>
        /// <returns>The result.</returns>
        protected virtual bool IsDelimiterCodeCompletionChar(char ch)
        {
            // Any character that is not a letter or digit counts, including '\0'. For example, '.'
            // and ';' return true and 'x' returns false.
            return !char.IsLetterOrDigit(ch);
        }

        /// <inheritdoc/>
        protected override void AfterLoad()
        {
            // The container is refilled from the loaded lines before the base finishes loading.
            SetSourceText(Strings);
            base.AfterLoad();
        }

        /// <summary>
        /// Returns <c>true</c> if text starts with comment, <c>false</c> otherwise.
        /// </summary>
        /// <param name="text">Text.</param>
        /// <param name="comment">Xml comment start characters.</param>
        /// <returns>The result.</returns>
        protected virtual bool IsCommentStartAt(string text, string comment)
        {
            // Leading whitespace is ignored, so an indented "    /// text" counts as starting with
            // "///".
            string trimmed = text.TrimStart();
            return trimmed.StartsWith(comment);
        }

        /// <summary>
        /// Returns <c>true</c> if comment at specified position finished, <c>false</c> otherwise.
        /// </summary>
        /// <param name="text">Text.</param>
        /// <param name="comment">Xml comment start characters.</param>
        /// <param name="position">Position in the text.</param>
        /// <returns></returns>
        protected virtual bool IsCommentEndAt(string text, string comment, int position)
        {
            // Trailing whitespace is trimmed, and the caret may sit at the trimmed end or one
            // character past it. For "   ///" (trimmed length 6) with "///", caret column 6 or 7
            // returns true.
            string trimmed = text.TrimEnd();
            return (position == trimmed.Length || position == trimmed.Length + 1) && trimmed.EndsWith(comment);
        }

        /// <summary>
        /// Finds all references of symbol at the specified text position.
        /// </summary>
        /// <param name="position">Text position.</param>
        /// <param name="allDocuments">To run operation in all documents or the current one only.</param>
        /// <param name="cancellationToken">Token used for cancellation requests.</param>
        /// <returns>Text ranges.</returns>
        protected virtual async Task<IRangeList?> FindReferencesAsync(Point position, bool allDocuments, CancellationToken cancellationToken)
        {
            try
            {
                // Every call builds a new list; a missing model or tree yields an empty list,
                // while cancellation yields null.
                IRangeList references = new RangeList();

                var model = Repository!.Model!;

                if (model == null)
                    return references;

                cancellationToken.ThrowIfCancellationRequested();

                var tree = model.SyntaxTree;

                if (tree == null)
                    return references;

                var symbol = Repository.FindDeclaration(model, position, true);

                if (symbol != null)
                {
                    // The declaration's own locations go in first; then the repository's reference
                    // locations are added.
                    AddSymbolReferences(references, ImmutableArray<ISymbol>.Empty.Add(symbol), tree, allDocuments);

                    // The repository search runs through Task.Run and respects the same token.
                    var symbols = await Task.Run(() =>
                        Repository!.FindReferencesAsync(symbol, allDocuments, cancellationToken), cancellationToken).ConfigureAwait(false);

                    cancellationToken.ThrowIfCancellationRequested();

                    AddSymbolReferences(references, symbols, tree, allDocuments);
                }

                // Sorting and removing entries that ReferencesComparer treats as equal gives one
                // entry per file, line and column span, in order.
                SortAndRemoveDuplicates(references);

                return references;
            }
            catch (OperationCanceledException)
            {
                // Null tells callers that the search was cancelled, which is different from an
                // empty result.
                return null;
            }
        }

        /// <summary>
        /// Finds all implementations of symbol at the specified text position.
        /// </summary>
        /// <param name="position">Text position.</param>
        /// <param name="cancellationToken">Token used for cancellation requests.</param>
        /// <param name="allDocuments">To find implementations in all documents or the current one only.</param>
        /// <returns>Text ranges.</returns>
        protected virtual async Task<IRangeList?> AsyncFindImplementations(Point position, CancellationToken cancellationToken, bool allDocuments)
        {
            try
            {
                IRangeList references = new RangeList();

                var model = Repository!.Model!;

                if (model == null)
                    return references;

                cancellationToken.ThrowIfCancellationRequested();

                var tree = model.SyntaxTree;

                if (tree == null)
                    return references;

                var symbol = Repository.FindDeclaration(model, position, true);

                if (symbol != null)
                {
                    // Unlike the reference search, the declaration itself is not added; only
                    // implementation locations are listed.
                    var symbols = await Repository.FindImplementations(symbol, cancellationToken).ConfigureAwait(false);

                    cancellationToken.ThrowIfCancellationRequested();

                    AddSymbolReferences(references, symbols, tree, allDocuments);
                }

                SortAndRemoveDuplicates(references);

                return references;
            }
            catch (OperationCanceledException)
            {
                return null;
            }
        }

        /// <summary>
        /// Reparses the text asynchronously.
        /// </summary>
        /// <param name="document">Text document.</param>
        /// <param name="first">First parsed line.</param>
        /// <param name="last">Last parsed line.</param>
        protected async void ReparseTextAsync(Microsoft.CodeAnalysis.Document document, int first, int last)
        {
            // Each run gets a fresh source that StopParsing can cancel.
            parseTokenSource = new CancellationTokenSource();

            var cancellationToken = parseTokenSource.Token;

            try
            {
                // The syntax pass (classification for coloring) runs first on a pool thread.
                await Task.Run(() => ParseSyntaxAsync(document, first, last, cancellationToken));

                // Reports the finished syntax pass before the semantic pass starts, so colors can
                // refresh early. This event is raised before the cancellation check below.
                if ((Options & SyntaxOptions.NotifyParseEvents) != 0)
                {
                    Notify(new SyntaxParserEventArgs(false, true, 0, int.MaxValue));
                }

                if (cancellationToken.IsCancellationRequested)
                    return;

                // Outline, guide lines, dividers and diagnostics are computed only after coloring,
                // and only if the run was not cancelled.
                await Task.Run(() => ParseSemanticAsync(document, cancellationToken));

                if (cancellationToken.IsCancellationRequested)
                    return;

                if ((Options & SyntaxOptions.NotifyParseEvents) != 0)
                {
                    Notify(new SyntaxParserEventArgs(true, true, 0, int.MaxValue));
                }

                // Raised only when both passes finish without cancellation.
                OnTextParsed();
            }
            catch (OperationCanceledException)
            {
                // Ignoring cancellation requests.
            }
        }

        /// <summary>
        /// Sets Roslyn source text.
        /// </summary>
        /// <param name="text">Roslyn source text.</param>
        protected virtual void SetSourceText(string text)
        {
            // Only the container changes here; the Roslyn document picks up the text on the next
            // UpdateDocument.
            SourceTextContainer.UpdateText(text);
        }

        /// <summary>
        /// Sets Roslyn source text.
        /// </summary>
        /// <param name="lines">Roslyn source text.</param>
        protected virtual void SetSourceText(IStringList lines)
        {
            // A null line list stores empty text.
            SetSourceText(lines != null ? lines.Text : string.Empty);
        }

        /// <summary>
        /// Creates the tokenizer.
        /// </summary>
        /// <returns>The result.</returns>
        protected virtual Tokenizer CreateTokenizer()
        {
            // Hook so a derived parser can supply its own Tokenizer, for example with a different
            // classification-to-style mapping.
            return new Tokenizer(this);
        }

        /// <inheritdoc/>
        protected override void InitLexer()
        {
            base.InitLexer();

            // The default styles are registered before the Roslyn-specific ones are appended.
            InitDefaultStyles();

            // These calls follow the order of RoslynLexToken, from TypeName through LocalName;
            // keep the two in step when a style is added or moved.
            AddStyle("Types", ParserConsts.DefaultTypeForeColor);
            AddStyle("Warnings", ParserConsts.DefaultWarningsForeColor);
            AddStyle("XmlParams", ParserConsts.DefaultXmlParamsForeColor);
            AddStyle("Methods", ParserConsts.DefaultMethodForeColor);
            AddStyle("ReswordsControl", ParserConsts.DefaultReswordsControlForeColor);
            AddStyle("ExcludedCode", ParserConsts.DefaultExcludedCodeForeColor);
            AddStyle("LocalsName", ParserConsts.DefaultLocalsNameForeColor);
        }

        /// <summary>
        /// Returns model diagnostics.
        /// </summary>
        /// <param name="model">Semantic model.</param>
        /// <returns>The result.</returns>
        protected virtual ImmutableArray<Diagnostic> GetDiagnostics(SemanticModel model)
        {
            // Hook for choosing which diagnostics to report; the default returns every diagnostic
            // of the semantic model.
            return model.GetDiagnostics();
        }

        /// <summary>
        /// Internals the get syntax errors.
        /// </summary>
        /// <param name="model">The model.</param>
        /// <param name="resolver">The resolver.</param>
        /// <param name="errors">The errors.</param>
        protected virtual void GetSyntaxErrorsInternal(SemanticModel model, SpanResolver resolver, IList<ISyntaxError> errors)
        {
            var diagnostics = GetDiagnostics(model);

            // The cap is applied before suppressed ids are filtered out, so suppressed entries
            // still count toward it. For example, with a cap of 100 where 30 of the first 100 are
            // suppressed, 70 errors are reported.
            IEnumerable<Diagnostic> source = diagnostics.ToArray();
            if (ParserConsts.MaxDiagnosticCount > 0)
                source = diagnostics.Take(ParserConsts.MaxDiagnosticCount);

            foreach (var diagnostic in source)
            {
                if (suppressedDiagnosticsHashSet != null && suppressedDiagnosticsHashSet.Contains(diagnostic.Id))
                    continue;

                // Positions come from the resolver built on the same text, so they match the
                // editor's line and column numbering.
                var lineSpan = resolver.GetLineSpan(diagnostic.Location.SourceSpan);
                // The start point is built as (column, line) because Point holds X then Y.
                var error = new SyntaxError(
                    new Point(lineSpan.StartLinePosition.Character, lineSpan.StartLinePosition.Line),
                    diagnostic.GetMessage(),
                    diagnostic.GetMessage(),
                    diagnostic.Id);

                // The end point completes the range so the whole diagnostic span can be
                // underlined, not just its start.
                error.Range.EndPoint = new Point(lineSpan.EndLinePosition.Character, lineSpan.EndLinePosition.Line);

                // Each Roslyn severity maps to the editor error type of the same name; any other
                // severity keeps the default type of SyntaxError.
                switch (diagnostic.Severity)
                {
                    case DiagnosticSeverity.Error:
                        error.ErrorType = SyntaxErrorType.Error;
                        break;

                    case DiagnosticSeverity.Warning:
                        error.ErrorType = SyntaxErrorType.Warning;
                        break;

                    case DiagnosticSeverity.Info:
                        error.ErrorType = SyntaxErrorType.Info;
                        break;

                    case DiagnosticSeverity.Hidden:
                        error.ErrorType = SyntaxErrorType.Hidden;
                        break;
                }

                // The original Roslyn diagnostic stays attached to the error for later code that
                // needs more than the message.
                error.UserData = diagnostic;

                errors.Add(error);
            }
        }

        /// <summary>
        /// Outlines the source code.
        /// </summary>
        /// <param name="tree">The tree.</param>
        /// <param name="text">The text.</param>
        /// <param name="ranges">The ranges.</param>
        protected virtual void OutlineInternal(RoslynSyntaxTree tree, SourceText text, IList<IRange> ranges)
        {
            // Region directives are outlined first, then syntax nodes; both start at level 0 and
            // each gets its own resolver.
            OutlineRegions(ranges, new SpanResolver(text), tree.GetRoot(), 0);
            OutlineNodes(ranges, new SpanResolver(text), tree.GetRoot(), 0);
        }

        /// <summary>
        /// Gets dividers.
        /// </summary>
        /// <param name="tree">The tree.</param>
        /// <param name="text">The text.</param>
        /// <param name="dividers">The dividers.</param>
        protected virtual void ProcessDividersInternal(RoslynSyntaxTree tree, SourceText text, IList<int> dividers)
        {
            // Passes the tree root to the ProcessDividers hook, which is empty in this class.
            ProcessDividers(dividers, new SpanResolver(text), tree.GetRoot());
        }

        /// <summary>
        /// Gets guide lines.
        /// </summary>
        /// <param name="tree">The tree.</param>
        /// <param name="text">The text.</param>
        /// <param name="guideLines">The guide lines.</param>
        protected virtual void ProcessGuideLinesInternal(RoslynSyntaxTree tree, SourceText text, IList<IRange> guideLines)
        {
            // Starts the guide-line walk from the tree root.
            ProcessGuideLines(guideLines, new SpanResolver(text), tree.GetRoot());
        }

        /// <summary>
        /// Gets dividers.
        /// </summary>
        /// <param name="dividers">The dividers.</param>
        /// <param name="resolver">The resolver.</param>
        /// <param name="node">The node.</param>
        protected virtual void ProcessDividers(IList<int> dividers, SpanResolver resolver, SyntaxNode node)
        {
        }

        /// <summary>
        /// Gets guide lines.
        /// </summary>
        /// <param name="ranges">The ranges.</param>
        /// <param name="resolver">The resolver.</param>
        /// <param name="node">The node.</param>
        protected virtual void ProcessGuideLines(IList<IRange> ranges, SpanResolver resolver, SyntaxNode node)
        {
            // Walks the tree depth first; the repository decides which nodes get a vertical
            // structure guide.
            if (node == null)
                return;

            if (Repository!.IsStructureGuideNode(node, out TextSpan span))
            {
                var lf = resolver.GetLineSpan(span);

                ranges.Add(new Veldevik.Common.Range(
                    new Point(lf.StartLinePosition.Character, lf.StartLinePosition.Line),
                    new Point(lf.EndLinePosition.Character, lf.EndLinePosition.Line)));
            }

            // Only child nodes are visited, not tokens or trivia, so guides come only from syntax
            // nodes.
            var childNodes = node.ChildNodes();
            foreach (var child in childNodes)
            {
                ProcessGuideLines(ranges, resolver, child);
            }
        }

        /// <summary>
        /// Outlines the regions.
        /// </summary>
        /// <param name="ranges">The ranges.</param>
        /// <param name="resolver">The resolver.</param>
        /// <param name="node">The node.</param>
        /// <param name="level">The level.</param>
        protected virtual void OutlineRegions(IList<IRange> ranges, SpanResolver resolver, SyntaxNode node, int level)
        {
        }

        /// <summary>
        /// Outlines the nodes.
        /// </summary>
        /// <param name="ranges">The ranges.</param>
        /// <param name="resolver">The resolver.</param>
        /// <param name="nodeOrToken">The node or token.</param>
        /// <param name="level">The level.</param>
        protected virtual void OutlineNodes(IList<IRange> ranges, SpanResolver resolver, SyntaxNodeOrToken nodeOrToken, int level)
        {
            // Comparing with a null node catches an empty node-or-token before any member is used.
            if (nodeOrToken == (SyntaxNode)null)
                return;

            string description;
            TextSpan span;

            // For tokens, collapsible leading and trailing trivia, such as comment blocks, become
            // outline ranges.
            if (nodeOrToken.IsToken)
            {
                var token = nodeOrToken.AsToken();

                if (Repository!.IsCollapsible(token.LeadingTrivia, out description, out span))
                {
                    var lf = resolver.GetLineSpan(span);

                    // Only spans covering more than one line are outlined, since a single-line
                    // block has nothing to fold.
                    if (lf.EndLinePosition.Line > lf.StartLinePosition.Line)
                    {
                        // A span that ends at column 0 of the next line is shortened by one
                        // character, so the range ends on the previous line instead of column 0 of
                        // the next.
                        if (lf.EndLinePosition.Character == 0)
                            lf = resolver.GetLineSpan(new TextSpan(span.Start, span.Length - 1));

                        ranges.Add(new OutlineRange(
                            new Point(lf.StartLinePosition.Character, lf.StartLinePosition.Line),
                            new Point(lf.EndLinePosition.Character, lf.EndLinePosition.Line),
                            level, description));
                    }
                }

                if (Repository.IsCollapsible(token.TrailingTrivia, out description, out span))
                {
                    var lf = resolver.GetLineSpan(span);

                    if (lf.EndLinePosition.Line > lf.StartLinePosition.Line)
                    {
                        if (lf.EndLinePosition.Character == 0)
                            lf = resolver.GetLineSpan(new TextSpan(span.Start, span.Length - 1));

                        ranges.Add(new OutlineRange(
                            new Point(lf.StartLinePosition.Character, lf.StartLinePosition.Line),
                            new Point(lf.EndLinePosition.Character, lf.EndLinePosition.Line),
                            level, description));
                    }
                }
            }

            // Nodes are tested with the OutlineComments option, so the repository can also fold
            // comments attached to them.
            if (nodeOrToken.IsNode && Repository!.IsCollapsible(nodeOrToken.AsNode(), out description, out span, (Options & SyntaxOptions.OutlineComments) != 0))
            {
                var lf = resolver.GetLineSpan(span);

                if (lf.EndLinePosition.Line > lf.StartLinePosition.Line)
                {
                    if (lf.EndLinePosition.Character == 0)
                        lf = resolver.GetLineSpan(new TextSpan(span.Start, span.Length - 1));

                    ranges.Add(new OutlineRange(
                        new Point(lf.StartLinePosition.Character, lf.StartLinePosition.Line),
                        new Point(lf.EndLinePosition.Character, lf.EndLinePosition.Line),
                        level, description));

                    // The level rises only below a node that produced a range, so the level counts
                    // how many folded ancestors a range has.
                    level++;
                }
            }

            // Recursion covers both nodes and tokens, so the trivia of every token is checked.
            var childNodes = nodeOrToken.ChildNodesAndTokens();

            foreach (var childNode in childNodes)
            {
                OutlineNodes(ranges, resolver, childNode, level);
            }
        }

        /// <summary>
        /// Synchronously updates roslyn document corresponding to the current text.
        /// </summary>
        /// <returns>The result.</returns>
        protected Microsoft.CodeAnalysis.Document? UpdateDocument()
        {
            lock (updateDocumentSync)
            {
                // Monitor locks are re-entrant, so a nested call on the same thread gets past the
                // lock; updateInProgress makes such a call, or a call with no pending change,
                // return the current document untouched.
                if (updateInProgress || !SourceTextContainer.Changed)
                    return Repository!.Document;

                updateInProgress = true;

                try
                {

                    // The first update adds the document and stores its id; later updates replace
                    // that document's text.
                    if (Repository!.DocumentId != null)
                        Repository.ReplaceDocument(Repository.DocumentId, SourceTextContainer.CurrentText);
                    else
                        Repository.DocumentId = Repository.AddDocument(FileName!, SourceTextContainer.CurrentText);

                    // Changed is cleared only after Roslyn accepted the text. If adding or
                    // replacing throws, the flag stays set and the next call tries again, while
                    // finally still releases updateInProgress.
                    SourceTextContainer.Changed = false;
                }
                finally
                {
                    updateInProgress = false;
                }

                return Repository.Document;
            }
        }

        /// <summary>
        /// Gets current character at the specified position.
        /// </summary>
        /// <param name="x">X carret position.</param>
        /// <param name="y">Y carret position.</param>
        /// <returns>The result.</returns>
        protected char GetCurrentChar(int x, int y)
        {
            // Returns '\0' for any position outside the lines, which TokenList.IsStopChar never
            // treats as a stop character.
            if (Strings != null && y >= 0 && y < Strings.Count)
            {
                string val = Strings[y];
                if (x >= 0 && x < val.Length)
                {
                    return val[x];
                }
            }

            return '\0';
        }

        /// <summary>
        /// Performs references sorting and removes duplicates.
        /// </summary>
        /// <param name="references">References list to sort.</param>
        protected void SortAndRemoveDuplicates(IList<IRange> references)
        {
            // Sorts a copy, clears the original and refills it, skipping each item equal to the
            // one before. This removes every duplicate only because equal items are adjacent after
            // sorting.
            List<IRange> sorted = new List<IRange>();

            sorted.AddRange(references);

            var comparer = new ReferencesComparer();

            sorted.Sort(comparer);

            references.Clear();

            IRange prev = null;

            foreach (var item in sorted)
            {
                if (prev == null || comparer.Compare(item, prev) != 0)
                {
                    references.Add(item);
                }

                prev = item;
            }
        }

        /// <summary>
        /// Gets text position 'Line' and 'Character' from the absolute position within text.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="pos">Absolute position in the text.</param>
        /// <param name="otherDocument">If <c>true</c> position located in another document.</param>
        /// <returns>The result.</returns>
        protected virtual Point GetPositionFromPos(SourceText text, int pos, bool otherDocument)
        {
            // Offsets in the current document are converted by the repository; other documents use
            // the line table of their own text.
            if (otherDocument)
            {
                var linePos = text.Lines.GetLinePosition(pos);
                return new Point(linePos.Character, linePos.Line);
            }
            else
            {
                return Repository!.GetPositionFromPos(text, pos);
            }
        }

        /// <summary>
        /// Adds all symbol references to the specified range list.
        /// </summary>
        /// <param name="references">The range list.</param>
        /// <param name="symbols">Symbol locations.</param>
        /// <param name="tree">Current syntax tree.</param>
        /// <param name="allDocuments">To search for symbol implementations (references) in all documents or the current one only.</param>
        protected virtual void AddSymbolReferences(IList<IRange> references, IEnumerable<ISymbol> symbols, RoslynSyntaxTree tree, bool allDocuments)
        {
            // Caches each tree's text so GetText runs once per tree, however many locations point
            // into it.
            Dictionary<RoslynSyntaxTree, SourceText> trees = new();

            foreach (var definition in symbols)
            {
                foreach (var location in definition.Locations)
                {
                    // Metadata and other non-source locations have no file position and are
                    // skipped.
                    if (location.IsInSource)
                    {
                        var otherTree = location.SourceTree!;

                        var otherDocument = otherTree != tree;

                        // With allDocuments false, only locations in the current tree are kept.
                        if (!allDocuments && otherDocument)
                            continue;

                        if (!trees.TryGetValue(otherTree, out var sourceText))
                        {
                            sourceText = otherTree.GetText();
                            trees.Add(location.SourceTree!, sourceText);
                        }

                        var referenceSpan = location.SourceSpan;

                        Point position = GetPositionFromPos(sourceText!, referenceSpan.Start, otherDocument);
                        Point endPosition = GetPositionFromPos(sourceText!, referenceSpan.End, otherDocument);
                        // Each range carries its file path and the full text of its first line,
                        // for showing next to the result.
                        IFileRange range = new FileRange(position, endPosition, otherTree.FilePath!, GetLineText(sourceText!, position.Y));

                        references.Add(range);
                    }
                }
            }
        }

        /// <summary>
        /// Adds all symbol references to the specified range list.
        /// </summary>
        /// <param name="references">The range list.</param>
        /// <param name="symbols">Symbol locations.</param>
        /// <param name="tree">Current syntax tree.</param>
        /// <param name="allDocuments">To search for symbol implementations (references) in all documents or the current one only.</param>
        protected virtual void AddSymbolReferences(IList<IRange> references, IEnumerable<ReferencedSymbol> symbols, RoslynSyntaxTree tree, bool allDocuments)
        {
            // Same as the ISymbol overload, but reads the reference locations of each
            // ReferencedSymbol through their Location property.
            Dictionary<RoslynSyntaxTree, SourceText> trees = new();

            foreach (var definition in symbols)
            {
                foreach (var location in definition.Locations)
                {
                    if (location.Location.IsInSource)
                    {
                        var otherTree = location.Location.SourceTree!;

                        var otherDocument = otherTree != tree;

                        if (!allDocuments && otherTree != tree)
                            continue;

                        if (!trees.TryGetValue(otherTree, out var sourceText))
                        {
                            sourceText = otherTree.GetText();
                            trees.Add(otherTree, sourceText);
                        }

                        var referenceSpan = location.Location.SourceSpan;

                        Point position = GetPositionFromPos(sourceText!, referenceSpan.Start, otherDocument);
                        Point endPosition = GetPositionFromPos(sourceText!, referenceSpan.End, otherDocument);
                        IFileRange range = new FileRange(position, endPosition, otherTree.FilePath!, GetLineText(sourceText!, position.Y));

                        references.Add(range);
                    }
                }
            }
        }

        private async Task DoGetSyntaxErrors(Microsoft.CodeAnalysis.Document document, SourceText text, CancellationToken cancellationToken)
        {
            // With syntax errors turned off, the cache is set to null so GetSyntaxErrors reports
            // nothing.
            if ((Options & SyntaxOptions.SyntaxErrors) != 0)
            {
                var semanticModel = await document.GetSemanticModelAsync(cancellationToken).ConfigureAwait(false);

                if (semanticModel != null)
                {
                    // Checked after the model is ready so a cancelled run does not replace the
                    // previous error list.
                    cancellationToken.ThrowIfCancellationRequested();

                    // The new list is filled while the lock is held, so a reader sees either the
                    // old complete list or the new complete one.
                    lock (cachedErrorsSync)
                    {
                        cachedErrors = new SyntaxErrors();
                        GetSyntaxErrorsInternal(semanticModel, new SpanResolver(text), cachedErrors);
                    }
                }
            }
            else
                lock (cachedErrorsSync)
                {
                    cachedErrors = null;
                }
        }

        private void DoProcessGuideLines(SourceText text, RoslynSyntaxTree tree)
        {
            // The option is checked under the lock, so turning guide lines off also clears the
            // cached list on the next pass.
            lock (cachedGuideLinesSync)
            {
                if ((Options & SyntaxOptions.RenderGuideLines) != 0)
                {
                    cachedGuideLines = new RangeList();
                    ProcessGuideLinesInternal(tree, text, cachedGuideLines);
                }
                else
                    cachedGuideLines = null;
            }
        }

        private void DoProcessDividers(SourceText text, RoslynSyntaxTree tree)
        {
            lock (cachedDividersSync)
            {
                // Dividers depend on SupportsContentDividers instead of an option bit.
                if (SupportsContentDividers())
                {
                    cachedDividers = new List<int>();
                    ProcessDividersInternal(tree, text, cachedDividers);
                }
                else
                    cachedDividers = null;
            }
        }

        private void DoOutline(SourceText text, RoslynSyntaxTree tree)
        {
            lock (cachedOutlineRangesSync)
            {
                // The outline cache is rebuilt from scratch on every pass while the Outline option
                // is set.
                if ((Options & SyntaxOptions.Outline) != 0)
                {
                    cachedOutlineRanges = new List<IRange>();
                    OutlineInternal(tree, text, cachedOutlineRanges);
                }
                else
                    cachedOutlineRanges = null;
            }
        }

        private string GetLineText(SourceText text, int index)
        {
            // A line index outside the text gives an empty string instead of throwing.
            if (index >= 0 && index < text.Lines.Count)
                return text.Lines[index].ToString();
            else
                return string.Empty;
        }

        /// <summary>
        /// Style numbers for the Roslyn-specific classifications. They continue beyond the numbers
        /// 0 to 8 that GetSyntaxToken returns directly, and Tokenizer.ParseText stores each number
        /// plus one in the color data.
        /// </summary>
        private enum RoslynLexToken
        {
            TypeName = 12,
            Warning = 13,
            XmlParams = 14,
            MethodName = 15,
            ControlKeyword = 16,
            ExcludedCode = 17,
            LocalName = 18,
        }

        /// <summary>
        /// Describes reference comparer.
        /// </summary>
        internal class ReferencesComparer : IComparer<IRange>
        {
            /// <inheritdoc/>
            public int Compare(IRange x, IRange y)
            {
                // When both ranges are file ranges they are ordered by file name first, using
                // string.Compare. After that, ranges are ordered by start line, start column, end
                // line and end column, and 0 means the same span.
                int result = 0;

                var xf = x as IFileRange;
                var yf = y as IFileRange;

                if (xf != null && yf != null)
                {
                    result = string.Compare(xf.FileName, yf.FileName);

                    if (result != 0)
                        return result;
                }

                result = x.StartPoint.Y - y.StartPoint.Y;
                if (result == 0)
                    result = x.StartPoint.X - y.StartPoint.X;

                if (result == 0)
                    result = x.EndPoint.Y - y.EndPoint.Y;
                if (result == 0)
                    result = x.EndPoint.X - y.EndPoint.X;

                return result;
            }
        }

        /// <summary>
        /// Add lexer token.
        /// </summary>
        public class LineToken
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="LineToken"/> class.
            /// </summary>
            /// <param name="line">The line.</param>
            /// <param name="start">The start.</param>
            /// <param name="len">The len.</param>
            /// <param name="style">The style.</param>
            public LineToken(int line, int start, int len, int style)
            {
                // A token is one styled run on one line: a start column, a length and a style
                // number.
                Line = line;
                Start = start;
                Length = len;
                Style = style;
            }

            /// <summary>
            /// Gets or sets the line.
            /// </summary>
            /// <value>The line.</value>
            public int Line { get; set; }

            /// <summary>
            /// Gets or sets the start.
            /// </summary>
            /// <value>The start.</value>
            public int Start { get; set; }

            /// <summary>
            /// Gets or sets the style.
            /// </summary>
            /// <value>The style.</value>
            public int Style { get; set; }

            /// <summary>
            /// Gets or sets the length.
            /// </summary>
            /// <value>The length.</value>
            public int Length { get; set; }

            /// <summary>
            /// Clones this instance.
            /// </summary>
            /// <returns>The result.</returns>
            public LineToken Clone()
            {
                // TokenList copies tokens between lines through Clone, so shifting a token on one
                // line never changes the copy on another.
                return new LineToken(Line, Start, Length, Style);
            }
        }

        /// <summary>
        /// Describes token list.
        /// </summary>
        public class TokenList : List<IList<LineToken>?>
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="TokenList"/> class.
            /// </summary>
            /// <param name="capacity">The capacity.</param>
            public TokenList(int capacity)
            {
                // The list index is the line number, and a null entry means the line has no tokens
                // yet.
                Capacity = capacity;
            }

            /// <summary>
            /// Positions the changed y.
            /// </summary>
            /// <param name="x">The x.</param>
            /// <param name="y">The y.</param>
            /// <param name="deltaY">The delta y.</param>
            public void PositionChangedY(int x, int y, int deltaY)
            {
                // Lines were inserted (deltaY > 0) or removed (deltaY < 0) at line y. Positions
                // outside the list are ignored.
                if (deltaY != 0 && y >= 0 && y < Count)
                {
                    if (deltaY > 0)
                    {
                        // For inserted lines the list first grows by deltaY null slots, then
                        // entries move down. With Count 10, y = 4 and deltaY = 2, the old entries
                        // 4 to 9 move to 6 to 11 and slot 5 becomes null.
                        for (int i = 0; i < deltaY; i++)
                        {
                            Add(null);
                        }

                        for (int i = Count - 1; i >= y + deltaY; i--)
                        {
                            this[i] = this[i - deltaY];
                        }

                        for (int i = y + 1; i < y + deltaY; i++)
                        {
                            this[i] = null;
                        }

                        // Line y keeps clones of only the tokens starting at or before the split
                        // column, while the original list moved to line y + deltaY keeps all of
                        // them for PositionChangedX to shift.
                        this[y] = CopyNextTokens(y, x);
                    }
                    else
                    {
                        // For removed lines, line y gains clones of the tokens from the joined
                        // line y - deltaY that start at or after x, and the lines below move up by
                        // -deltaY.
                        for (int i = y; i < Count + deltaY - 1; i++)
                        {
                            if (i == y)
                                this[i] = CopyPrevTokens(this[i], i - deltaY, x);
                            else
                                this[i] = this[i - deltaY];
                        }

                        // Trailing entries are then removed, stopping early if the list becomes
                        // empty.
                        for (int i = 0; i <= -deltaY; i++)
                        {
                            if (Count == 0)
                                break;

                            RemoveAt(Count - 1);
                        }
                    }
                }
            }

            /// <summary>
            /// Positions the changed x.
            /// </summary>
            /// <param name="x">The x.</param>
            /// <param name="y">The y.</param>
            /// <param name="deltaX">The delta x.</param>
            /// <param name="ch">The ch.</param>
            public void PositionChangedX(int x, int y, int deltaX, char ch)
            {
                // Adjusts tokens on one line after deltaX characters were inserted (positive) or
                // deleted (negative) at column x.
                if (deltaX != 0 && y >= 0 && y < Count)
                {
                    var list = this[y];
                    if (list != null)
                    {
                        foreach (var item in list)
                        {
                            // Token is after the change.
                            if (item.Start >= x)
                            {
                                // A token starting at or after the edit moves with it, clamped so
                                // its start never goes below 0.
                                item.Start += deltaX;
                                item.Start = Math.Max(item.Start, 0);
                            }
                            else if (deltaX < 0 && (item.Start >= x + deltaX))
                            {
                                // On deletion, a token that starts inside the deleted columns x +
                                // deltaX up to x loses length, clamped at 0.
                                item.Length += deltaX;
                                item.Length = Math.Max(item.Length, 0);
                            }

                            // Token right before the change.
                            else if ((item.Start + item.Length >= x && deltaX > 0) ||
                                    (item.Start + item.Length > x && deltaX < 0))
                            {
                                // A token touching the edit grows or shrinks with it. Inserting
                                // right at the token's end with a punctuation or separator
                                // character does not extend it: a token at columns 4 to 6 grows
                                // from length 3 to 5 when "ab" is typed at column 7, but keeps
                                // length 3 when ";" is typed there.
                                if (!(item.Start + item.Length == x && deltaX > 0 && IsStopChar(ch)))
                                {
                                    // Tokens of length int.MaxValue, which run to the end of the
                                    // line, are not grown, so the length cannot overflow.
                                    item.Length += item.Length == int.MaxValue ? 0 : deltaX;
                                    item.Length = Math.Max(item.Length, 0);
                                }
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Positions the changed.
            /// </summary>
            /// <param name="x">The x.</param>
            /// <param name="y">The y.</param>
            /// <param name="deltaX">The delta x.</param>
            /// <param name="deltaY">The delta y.</param>
            /// <param name="ch">The ch.</param>
            public void PositionChanged(int x, int y, int deltaX, int deltaY, char ch)
            {
                // Negative coordinates are ignored.
                if (y < 0 || x < 0)
                    return;

                if (deltaY > 0)
                {
                    // Lines are split first, then columns are shifted on the line now holding the
                    // text that followed the break.
                    PositionChangedY(x, y, deltaY);
                    PositionChangedX(x, y + deltaY, deltaX, ch);
                }
                else if (deltaY < 0)
                {
                    // When lines are joined, the columns of the lower line are shifted before its
                    // tokens are merged into line y.
                    PositionChangedX(0, y - deltaY, deltaX, ch);
                    PositionChangedY(x, y, deltaY);
                }
                else
                {
                    PositionChangedX(x, y, deltaX, ch);
                }
            }

            /// <summary>
            /// Gets the tokens.
            /// </summary>
            /// <param name="index">The index.</param>
            /// <param name="add">If <c>true</c> add.</param>
            /// <returns>The result.</returns>
            public IList<LineToken>? GetTokens(int index, bool add)
            {
                // The list is padded with null slots up to index even when add is false, so
                // reading past the end raises Count. A negative index returns null.
                if (index >= 0)
                {
                    while (index >= Count)
                        Add(null);

                    var result = this[index];

                    if (result == null && add)
                    {
                        result = new List<LineToken>();
                        this[index] = result;
                    }

                    return result;
                }

                return null;
            }

            /// <summary>
            /// Adds the tokens.
            /// </summary>
            /// <param name="tokens">The tokens.</param>
            public void AddTokens(IList<LineToken> tokens)
            {
                // The list goes into the slot of its first token's line; lists built by
                // AddSyntaxToken always hold tokens of a single line. Null or empty lists are
                // ignored.
                if (tokens != null && tokens.Count > 0)
                {
                    int line = tokens[0].Line;
                    // Called only to pad the list, so the indexer assignment below has a slot to
                    // write to.
                    GetTokens(line, false);
                    this[line] = tokens;
                }
            }

            /// <summary>
            /// Copies the next tokens.
            /// </summary>
            /// <param name="index">The index.</param>
            /// <param name="start">The start.</param>
            /// <returns>The result.</returns>
            private IList<LineToken> CopyNextTokens(int index, int start)
            {
                // Returns null when the line has no tokens; otherwise clones the tokens that start
                // at or before the given column.
                IList<LineToken> result;

                if (this[index] == null)
                    return null;

                result = new List<LineToken>();

                foreach (var item in this[index])
                {
                    if (item.Start <= start)
                        result.Add(item.Clone());
                }

                return result;
            }

            /// <summary>
            /// Copies the prev tokens.
            /// </summary>
            /// <param name="tokens">The tokens.</param>
            /// <param name="index">The index.</param>
            /// <param name="start">The start.</param>
            /// <returns>The result.</returns>
            private IList<LineToken> CopyPrevTokens(IList<LineToken> tokens, int index, int start)
            {
                // Appends to the existing list of the target line, or creates one when only the
                // source line has tokens; when neither has tokens the result is null.
                var result = tokens ?? (this[index] != null ? new List<LineToken>() : null);
                if (result != null && this[index] != null)
                {
                    foreach (var item in this[index])
                    {
                        if (item.Start >= start)
                            result.Add(item.Clone());
                    }
                }

                return result;
            }

            private bool IsStopChar(char ch)
            {
                // Punctuation and separator characters count, but '\0', the value GetCurrentChar
                // returns off the text, does not.
                return ch != '\0' && (char.IsPunctuation(ch) || char.IsSeparator(ch));
            }
        }

        /// <summary>
        /// Helper for source span resolution.
        /// </summary>
        public class SpanResolver
        {
            /// <summary>
            /// The last matched line is remembered because lookups usually move forward through the
            /// text, so most of them skip the binary search.
            /// </summary>
            private LineSpan lastSpan;
            /// <summary>
            /// Line spans are kept in line order, which also orders them by start offset, as the
            /// binary search in FindLineSpan requires.
            /// </summary>
            private SortList<LineSpan> lines = new SortList<LineSpan>();
            private IComparer<LineSpan> spanComparer = new SpanComparer();

            /// <summary>
            /// New instance of the <see cref="SpanResolver"/> class.
            /// </summary>
            /// <param name="text">Source text.</param>
            public SpanResolver(SourceText text)
            {
                foreach (var textLine in text.Lines)
                {
                    // Each stored span runs two characters past the end of the line's text, so an
                    // offset inside a two-character line break still resolves to that line.
                    lines.Add(new LineSpan(textLine.LineNumber, textLine.Start, textLine.End + 2));
                }
            }

            /// <summary>
            /// Gets absolute position where line span begins.
            /// </summary>
            /// <param name="line">Line index.</param>
            /// <returns>The result.</returns>
            public int GetLineSpanStart(int line)
            {
                // Returns -1 for a line index outside the text instead of throwing.
                if (line < 0 || line >= lines.Count)
                    return -1;

                return lines[line].Start;
            }

            /// <summary>
            /// Gets absolute position where line span ends.
            /// </summary>
            /// <param name="line">Line index.</param>
            /// <returns>The result.</returns>
            public int GetLineSpanEnd(int line)
            {
                if (line < 0 || line >= lines.Count)
                    return -1;

                return lines[line].End;
            }

            /// <summary>
            /// Gets text position corresponding to the specified text span.
            /// </summary>
            /// <param name="span">Text span.</param>
            /// <returns>The result.</returns>
            public FileLinePositionSpan GetLineSpan(TextSpan span)
            {
                LineSpan start = FindLineSpan(span.Start);
                LineSpan end = FindLineSpan(span.End);

                return new FileLinePositionSpan(
                    string.Empty,
                    new Microsoft.CodeAnalysis.Text.LinePosition(start.Line, span.Start - start.Start),
                    new Microsoft.CodeAnalysis.Text.LinePosition(end.Line, span.End - end.Start));
            }

            private LineSpan FindLineSpan(int position)
            {
                // The key holds only the offset. SpanComparer reports 0 when a stored span
                // contains it, so the search lands on the containing line.
                LineSpan key = new LineSpan(0, position, 0);
                // The default lastSpan has End 0, so it matches nothing until the first real
                // lookup has stored a line.
                if (spanComparer.Compare(lastSpan, key) == 0)
                {
                    return lastSpan;
                }

                int index;
                if (lines.FindFirst(key, out index, spanComparer))
                {
                    lastSpan = lines[index];
                    return lastSpan;
                }

                // An offset beyond every line resolves to the last line; with no lines at all, a
                // span starting at 0 and covering everything is returned.
                if (lines.Count > 0)
                {
                    lastSpan = lines[lines.Count - 1];
                    return lastSpan;
                }

                return new LineSpan(0, 0, int.MaxValue);
            }

            internal struct LineSpan
            {
                public int Line;
                public int Start;
                public int End;

                public LineSpan(int line, int start, int end)
                {
                    Line = line;
                    Start = start;
                    End = end;
                }
            }

            private class SpanComparer : IComparer<LineSpan>
            {
                public int Compare(LineSpan x, LineSpan y)
                {
                    // The comparer is asymmetric: x is a stored line span and y the key, and 0
                    // means x contains y's start.
                    if (x.Start <= y.Start && x.End > y.Start)
                        return 0;

                    return x.Start - y.Start;
                }
            }
        }

        /// <summary>
        /// Helper text tokenizer.
        /// </summary>
        public class Tokenizer
        {
            /// <summary>
            /// Starts as an empty list, so Initialized stays false until a classification fills it.
            /// Clear sets it to null, and the next ParsedAsync installs a new list.
            /// </summary>
            private TokenList? tokens = new TokenList(0);
            /// <summary>
            /// Guards every read or replacement of the token list, since parsing runs on pool
            /// threads while the editor paints and edits.
            /// </summary>
            private object tokenSync = new object();

            /// <summary>
            /// Initializes a new instance of the <see cref="Tokenizer"/> class.
            /// </summary>
            /// <param name="parser">The parser.</param>
            public Tokenizer(RoslynParser parser)
            {
            }

            /// <summary>
            /// Gets if tokenizer initialized.
            /// </summary>
            public bool Initialized
            {
                get
                {
                    lock (tokenSync)
                    {
                        // True only when at least one line slot exists, even if every slot is
                        // still null.
                        return tokens != null && tokens.Count > 0;
                    }
                }
            }

            /// <summary>
            /// Gets count of already parsed lines.
            /// </summary>
            public int ParsedCount
            {
                get
                {
                    lock (tokenSync)
                    {
                        return tokens != null ? tokens.Count : 0;
                    }
                }
            }

            /// <summary>
            /// Clears parsed lines information.
            /// </summary>
            public void Clear()
            {
                lock (tokenSync)
                {
                    if (tokens != null)
                    {
                        tokens.Clear();
                        tokens = null;
                    }
                }
            }

            /// <summary>
            /// Determines if the specified line already parsed.
            /// </summary>
            /// <param name="line">Line to test.</param>
            /// <returns><c>true</c> if already parsed; otherwise, <c>false</c>.</returns>
            public bool AlreadyParsed(int line)
            {
                return line < ParsedCount;
            }

            /// <summary>
            /// Adds parse tokens.
            /// </summary>
            /// <param name="tokens">The tokens.</param>
            /// <param name="replace">Whether should replace.</param>
            public virtual void AddTokens(TokenList tokens, bool replace)
            {
                lock (tokenSync)
                {
                    // A full parse, or the first one, adopts the given list as the new token store
                    // without copying it; otherwise each line's list replaces the matching slot.
                    if (replace || this.tokens == null)
                    {
                        this.tokens = tokens;
                    }
                    else
                    {
                        foreach (IList<LineToken>? currentTokenList in tokens)
                        {
                            this.tokens.AddTokens(currentTokenList!);
                        }
                    }
                }
            }

            /// <summary>
            /// Parses lines form the source code using classifier.
            /// </summary>
            /// <param name="document">Text document.</param>
            /// <param name="first">First parsed line.</param>
            /// <param name="last">Last parsed line.</param>
            /// <param name="cancellationToken">The cancellation token.</param>
            public async Task ParsedAsync(Microsoft.CodeAnalysis.Document document, int first, int last, CancellationToken cancellationToken)
            {
                // The text is fetched once and shared by the resolver and the range calculation
                // below.
                var text = await document.GetTextAsync(cancellationToken).ConfigureAwait(false);

                if (text == null)
                    return;

                cancellationToken.ThrowIfCancellationRequested();

                var resolver = new SpanResolver(text);

                // A request for the whole document (last = int.MaxValue) is narrowed to the first
                // line plus the look-ahead, and any other request gets the look-ahead added to its
                // last line; EnsureParsed fills later lines as scrolling asks for them.
                if (last != int.MaxValue)
                    last += ParserConsts.LookAheadLinesAsync;
                else
                    last = first + ParserConsts.LookAheadLinesAsync;

                // The classified range ends at the end of the last wanted line, clamped to the
                // text length, or at the end of the text when that line lies beyond it.
                var end = last < text.Lines.Count ? Math.Min(resolver.GetLineSpanEnd(last), text.Length) : text.Length;

                // Classification always starts at offset 0, whatever first is.
                var slice = new TextSpan(0, end);

                var classifiedSpans = await Classifier.GetClassifiedSpansAsync(document, slice, cancellationToken).ConfigureAwait(false);

                if (classifiedSpans == null)
                    return;

                // The capacity covers every line up to the narrowed last line, plus one.
                var tokenList = GetTokens(classifiedSpans, resolver, Math.Min(last, text.Lines.Count) + 1);

                // Replaces the whole token store, so colors from an older parse do not remain.
                AddTokens(tokenList, true);
            }

            /// <summary>
            /// Parses the colorizing information if it is not already parsed.
            /// </summary>
            /// <param name="document">Document.</param>
            /// <param name="line">Last line.</param>
            public void EnsureParsed(Microsoft.CodeAnalysis.Document document, int line)
            {
                // Runs synchronously on the caller's thread because StartParsing needs the colors
                // before painting.
                var text = document.GetTextAsync(CancellationToken.None).Result;

                if (text == null)
                    return;

                var resolver = new SpanResolver(text);

                // Continues from the first line without a slot, so lines already classified are
                // not classified again.
                var first = ParsedCount;
                var last = line + ParserConsts.LookAheadLines;

                // Missing lines resolve to -1 in the resolver, so the start offset is clamped to
                // 0.
                var start = Math.Max(resolver.GetLineSpanStart(first), 0);
                var end = last < text.Lines.Count ? Math.Min(resolver.GetLineSpanEnd(last), text.Length) : text.Length;
                // Only the text from the first unparsed line to the look-ahead end is classified.
                // The resolver still holds the whole text, so tokens get their absolute line
                // numbers.
                var slice = new TextSpan(start, end - start);

                var classifiedSpans = Classifier.GetClassifiedSpansAsync(document, slice, CancellationToken.None).Result;

                if (classifiedSpans == null)
                    return;

                var tokenList = GetTokens(classifiedSpans, resolver, last - first + 1);

                // The new lines are merged into the existing store instead of replacing it.
                AddTokens(tokenList, false);
            }

            /// <summary>
            /// ParseText tokenizer.
            /// </summary>
            /// <param name="line">The line.</param>
            /// <param name="colorData">The color data.</param>
            public void ParseText(int line, ref StringItemInfo[]? colorData)
            {
                // Every cell is reset first, so a character with no token ends up with Data 0 and
                // no old color remains. The array must not be null.
                for (int j = 0; j < colorData!.Length; j++)
                {
                    colorData[j].Data = 0;
                    colorData[j].TextStyle = TextStyle.None;
                }

                lock (tokenSync)
                {
                    if (tokens == null)
                        return;

                    // Reading a line past the end pads the store with null slots, which raises
                    // ParsedCount.
                    IList<LineToken>? toks = tokens.GetTokens(line, false);

                    if (toks != null)
                    {
                        int max = colorData.Length;
                        foreach (var token in toks)
                        {
                            // Tokens are clipped to the array length. When tokens overlap, the one
                            // later in the list wins, because it is written last.
                            for (int i = token.Start; i < Math.Min(max, token.Start + token.Length); i++)
                            {
                                colorData[i].Data = (byte)(token.Style + 1);
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Gets the tokens.
            /// </summary>
            /// <param name="spans">The spans.</param>
            /// <param name="resolver">The resolver.</param>
            /// <param name="capacity">The capacity.</param>
            /// <returns>The result.</returns>
            public virtual TokenList GetTokens(IEnumerable<ClassifiedSpan> spans, SpanResolver resolver, int capacity)
            {
                // The capacity only reserves space; GetTokens pads further if a span reaches a
                // higher line.
                TokenList tokenList = new TokenList(capacity);

                AddSyntaxTokens(tokenList, resolver, spans);

                return tokenList;
            }

            /// <summary>
            /// Called when text position is changed.
            /// </summary>
            /// <param name="x">The x.</param>
            /// <param name="y">The y.</param>
            /// <param name="deltaX">The delta x.</param>
            /// <param name="deltaY">The delta y.</param>
            /// <param name="ch">The ch.</param>
            public void PositionChanged(int x, int y, int deltaX, int deltaY, char ch)
            {
                lock (tokenSync)
                {
                    // Tokens are shifted under the same lock as painting, so ParseText never sees
                    // a half-shifted line.
                    if (tokens != null)
                        tokens.PositionChanged(x, y, deltaX, deltaY, ch);
                }
            }

            /// <summary>
            /// Gets the syntax token based on classified span.
            /// </summary>
            /// <param name="span">The span.</param>
            /// <returns>The result.</returns>
            protected virtual int GetSyntaxToken(ClassifiedSpan span)
            {
                // Maps each Roslyn classification to a style number. Unknown classifications get
                // 6, and -1 tells AddSyntaxToken to skip the span. Comments share a style with
                // documentation-comment text, and strings share one with preprocessor text.
                switch (span.ClassificationType)
                {
                    case ClassificationTypeNames.Comment:
                        return 3;

                    case ClassificationTypeNames.Identifier:
                    case ClassificationTypeNames.FieldName:
                    case ClassificationTypeNames.NamespaceName:
                    case ClassificationTypeNames.ParameterName:
                    case ClassificationTypeNames.PropertyName:
                    case ClassificationTypeNames.EnumMemberName:
                        return 0;

                    case ClassificationTypeNames.Keyword:
                        return 2;

                    case ClassificationTypeNames.NumericLiteral:
                        return 1;
                    case ClassificationTypeNames.PreprocessorKeyword:
                        return 8;
                    case ClassificationTypeNames.PreprocessorText:
                        return 7;
                    case ClassificationTypeNames.Punctuation:
                    case ClassificationTypeNames.Operator:
                        return 5;

                    case ClassificationTypeNames.StringLiteral:
                    case ClassificationTypeNames.VerbatimStringLiteral:
                    case ClassificationTypeNames.Text:
                        return 7;

                    case ClassificationTypeNames.XmlDocCommentAttributeName:
                    case ClassificationTypeNames.XmlDocCommentAttributeQuotes:
                    case ClassificationTypeNames.XmlDocCommentEntityReference:
                    case ClassificationTypeNames.XmlDocCommentAttributeValue:
                    case ClassificationTypeNames.XmlLiteralEmbeddedExpression:
                    case ClassificationTypeNames.XmlDocCommentCDataSection:
                    case ClassificationTypeNames.XmlDocCommentComment:
                    case ClassificationTypeNames.XmlDocCommentDelimiter:
                    case ClassificationTypeNames.XmlDocCommentName:
                    case ClassificationTypeNames.XmlDocCommentProcessingInstruction:
                    case ClassificationTypeNames.XmlLiteralAttributeName:
                    case ClassificationTypeNames.XmlLiteralAttributeQuotes:
                    case ClassificationTypeNames.XmlLiteralEntityReference:
                    case ClassificationTypeNames.XmlLiteralAttributeValue:
                    case ClassificationTypeNames.XmlLiteralComment:
                    case ClassificationTypeNames.XmlLiteralDelimiter:
                    case ClassificationTypeNames.XmlLiteralName:
                    case ClassificationTypeNames.XmlLiteralText:
                    case ClassificationTypeNames.XmlLiteralCDataSection:
                    case ClassificationTypeNames.XmlLiteralProcessingInstruction:
                        return 4;

                    case ClassificationTypeNames.XmlDocCommentText:
                        return 3;

                    case ClassificationTypeNames.ClassName:
                    case ClassificationTypeNames.InterfaceName:
                    case ClassificationTypeNames.DelegateName:
                    case ClassificationTypeNames.ModuleName:
                    case ClassificationTypeNames.StructName:
                    case ClassificationTypeNames.EnumName:
                    case ClassificationTypeNames.TypeParameterName:
                        return (int)RoslynLexToken.TypeName;

                    case ClassificationTypeNames.ExcludedCode:
                        return (int)RoslynLexToken.ExcludedCode;

                    case ClassificationTypeNames.MethodName:
                    case ClassificationTypeNames.ExtensionMethodName:
                        return (int)RoslynLexToken.MethodName;
                    case ClassificationTypeNames.ControlKeyword:
                        return (int)RoslynLexToken.ControlKeyword;

                    case ClassificationTypeNames.LocalName:
                        return (int)RoslynLexToken.LocalName;

                    case ClassificationTypeNames.StaticSymbol:
                        // Roslyn reports the static-symbol classification in addition to another
                        // classification for the same text, so it is skipped rather than painting
                        // over that other style.
                        return -1;

                    default:
                        return 6;
                }
            }

            /// <summary>
            /// Adds a syntax token.
            /// </summary>
            /// <param name="tokens">The tokens.</param>
            /// <param name="linePosition">The line position.</param>
            /// <param name="style">The style.</param>
            protected void AddSyntaxToken(TokenList tokens, FileLinePositionSpan linePosition, int style)
            {
                for (int i = linePosition.StartLinePosition.Line; i <= linePosition.EndLinePosition.Line; i++)
                {
                    var list = tokens.GetTokens(i, true)!;
                    int start = i == linePosition.StartLinePosition.Line ? linePosition.StartLinePosition.Character : 0;
                    int end = i == linePosition.EndLinePosition.Line ? linePosition.EndLinePosition.Character : int.MaxValue;
                    // Empty pieces, such as a span ending at column 0 of its last line, add no
                    // token for that line.
                    if (end > start)
                        list.Add(new LineToken(i, start, end - start, style));
                }
            }

            /// <summary>
            /// Adds a syntax token.
            /// </summary>
            /// <param name="tokens">The tokens.</param>
            /// <param name="resolver">The resolver.</param>
            /// <param name="span">The span.</param>
            protected virtual void AddSyntaxToken(TokenList tokens, SpanResolver resolver, ClassifiedSpan span)
            {
                // Spans mapped to a negative style are dropped before their position is converted.
                int style = GetSyntaxToken(span);

                if (style >= 0)
                    AddSyntaxToken(tokens, resolver.GetLineSpan(span.TextSpan), style);
            }

            /// <summary>
            /// Adds the syntax tokens.
            /// </summary>
            /// <param name="tokens">The tokens.</param>
            /// <param name="resolver">The resolver.</param>
            /// <param name="spans">The spans.</param>
            protected virtual void AddSyntaxTokens(TokenList tokens, SpanResolver resolver, IEnumerable<ClassifiedSpan> spans)
            {
                // Spans are added in the order the classifier returned them, which decides which
                // token ParseText paints last where tokens overlap.
                foreach (var item in spans)
                {
                    AddSyntaxToken(tokens, resolver, item);
                }
            }
        }
    }
}
