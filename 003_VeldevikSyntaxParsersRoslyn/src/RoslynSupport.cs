/*
 * Supporting pieces for the Roslyn parsers. Nullable annotations are enabled for the whole file,
 * which is why only IRoslynSolution marks its parameters and results with "?".
 * DocumentationComment reads the summary, returns and remarks of an XML doc fragment into flat
 * single-spaced text. RoslynSourceText wraps a plain string as a Roslyn SourceText. A set of
 * interfaces describes the workspace, the completion repository and the signature help,
 * indentation, code fix and refactoring services. MergeChanges folds two rounds of text changes
 * into one. The two TryGetBreakpointSpan helpers share one walk: take the token at a position,
 * climb its parents, and stop at the first node of an accepted kind.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.CodeAnalysis.FindSymbols;
using Veldevik.Syntax.Parsers.Roslyn.CodeCompletion;
using Veldevik.Common;
using Veldevik.Common.DotNet.Projects;
using System.Xml.Linq;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Text;
using Veldevik.Syntax.CodeCompletion;
using Cs = Microsoft.CodeAnalysis.CSharp.Syntax;
using Vb = Microsoft.CodeAnalysis.VisualBasic.Syntax;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// Why signature help is asked for.
    /// </summary>
    public enum SignatureHelpTriggerReason
    {
        InvokeSignatureHelpCommand,
        TypeCharCommand,
        RetriggerCommand,
    }

    /// <summary>
    /// The parts of an XML documentation comment that quick info shows.
    /// </summary>
    public class DocumentationComment
    {
        /// <summary>
        /// Shared instance whose three texts are all null, because none of its properties is ever
        /// set; FromXmlFragment returns this same object for blank input and for input that is not
        /// XML.
        /// </summary>
        public static readonly DocumentationComment Empty = new DocumentationComment();

        /// <summary>
        /// Each text is null when the fragment has no such element and an empty string when the
        /// element is present but empty; only FromXmlFragment sets the three texts.
        /// </summary>
        public string SummaryText { get; private set; }

        public string ReturnsText { get; private set; }

        public string RemarksText { get; private set; }

        /// <summary>
        /// Reads summary, returns and remarks from a fragment such as "&lt;summary&gt;...&lt;/summary&gt;".
        /// Text of cref and name references is kept; a fragment that is no XML gives <see cref="Empty"/>.
        /// </summary>
        public static DocumentationComment FromXmlFragment(string xml)
        {
            // Null, empty or whitespace-only input returns Empty without parsing.
            if (string.IsNullOrWhiteSpace(xml))
                return Empty;
            try
            {
                // Wrapping the fragment in a root element lets several top-level elements, such as
                // a summary followed by a returns, parse as one document; whitespace is kept
                // because GetText collapses it itself.
                var root = XElement.Parse("<root>" + xml + "</root>", LoadOptions.PreserveWhitespace);
                // A full "<member>" entry is read from its first member element; otherwise the
                // tags are looked up directly under the wrapper.
                var member = root.Element("member") ?? root;
                return new DocumentationComment
                {
                    SummaryText = GetText(member.Element("summary")),
                    ReturnsText = GetText(member.Element("returns")),
                    RemarksText = GetText(member.Element("remarks")),
                };
            }
            catch (System.Xml.XmlException)
            {
                // Only XmlException is caught, so any other exception reaches the caller.
                return Empty;
            }
        }

        /// <summary>
        /// Walks every descendant node in document order: text nodes add their text, and elements
        /// with no child nodes add one attribute value. For example, &lt;see
        /// cref="T:System.String"/&gt; adds "System.String", the part after the last colon.
        /// Attributes are tried in the order cref, name, langword, and an element with none of them
        /// adds nothing.
        /// </summary>
        private static string GetText(XElement element)
        {
            // A missing element gives null rather than an empty string, so callers can tell
            // "absent" from "empty".
            if (element == null)
                return null;
            var sb = new StringBuilder();
            foreach (var node in element.DescendantNodes())
            {
                if (node is XText text)
                    sb.Append(text.Value);
                else if (node is XElement e && !e.Nodes().Any())
                    sb.Append(((string)e.Attribute("cref") ?? (string)e.Attribute("name") ?? (string)e.Attribute("langword") ?? string.Empty).Split(':').Last());
            }
            // Splits on spaces, CR, LF and tabs and joins with single spaces, so "\n   Gets
            // the\tvalue. " becomes "Gets the value.".
            return string.Join(" ", sb.ToString().Split(new[] { ' ', '\r', '\n', '\t' }, StringSplitOptions.RemoveEmptyEntries));
        }
    }

    /// <summary>
    /// The editor text as Roslyn source text, tied to its container.
    /// </summary>
    public class RoslynSourceText : SourceText
    {
        /// <summary>
        /// Returned by Container; the constructor stores it as given.
        /// </summary>
        private readonly RoslynTextContainer container;
        private readonly string text;

        public RoslynSourceText(RoslynTextContainer container, string text)
        {
            this.container = container;
            // A null text becomes the empty string, so Length is 0 and the other members work on
            // it.
            this.text = text ?? string.Empty;
        }

        public override SourceTextContainer Container => container;

        /// <summary>
        /// Reports UTF-8 for every instance, whatever encoding the editor text came from.
        /// </summary>
        public override Encoding Encoding => Encoding.UTF8;

        public override int Length => text.Length;

        /// <summary>
        /// Delegates to the string indexer, so a position outside 0..Length-1 throws
        /// IndexOutOfRangeException.
        /// </summary>
        public override char this[int position] => text[position];

        public override void CopyTo(int sourceIndex, char[] destination, int destinationIndex, int count)
            => text.CopyTo(sourceIndex, destination, destinationIndex, count);

        public override string ToString() => text;

        /// <summary>
        /// The span must lie within the text; otherwise Substring throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public override string ToString(TextSpan span) => text.Substring(span.Start, span.Length);
    }

    /// <summary>
    /// The Roslyn workspace behind the parsers: projects, documents and references.
    /// </summary>
    public interface IRoslynSolution
    {
        /// <summary>
        /// Both AddDocument overloads default to the default project (projectId null) and to
        /// opening the document; the id they return is nullable and must be checked.
        /// </summary>
        DocumentId? AddDocument( string? fileName, SourceText? text, ProjectId? projectId = null, bool open = true);
        DocumentId? AddDocument( string? fileName, string? text, ProjectId? projectId = null, bool open = true);
        void AddReference(MetadataReference? reference, ProjectId? projectId = null);
        int BeginUpdate();
        bool CloseDocument(DocumentId? documentId);
        int DisableUpdate();
        bool DocumentBelongsToDefaultProject(DocumentId? documentId);
        int EnableUpdate();
        int EndUpdate();
        Document? FindDocument(string? fileName, ProjectId? projectId = null);
        Project? GetProject(ProjectId? projectId);
        Project? GetProject(string? projectName);
        bool IsDocumentOpen(DocumentId? documentId);
        void OpenDocument(DocumentId? documentId);
        bool RegisterAssembly(string? name, ProjectId? projectId = null);
        bool RegisterCode(string? fileName, string? text, ProjectId? projectId = null);
        void RegisterCodeFiles( string[] files, ProjectId? projectId = null);
        bool RegisterNamespaces(string[]? nameSpaces, ProjectId? projectId = null, string? rootNamespace = null);
        bool RemoveDocument(DocumentId? documentId);
        bool RemoveDocument(string? fileName, ProjectId? projectId = null);
        bool ReplaceDocument(DocumentId? documentId, string text);
        bool ReplaceDocument(DocumentId? documentId, SourceText? text);
        string[] ScriptSearchPaths { get; set; }
        Solution? Solution { get; }
        bool UnregisterAssembly(string name, ProjectId? projectId = null);
        void UnregisterCode( string? fileName, ProjectId? projectId = null);
        void UnregisterCodeFiles(string[]? files, ProjectId? projectId = null);
        void Update();
        int UpdateCount { get; }
        IRoslynSolution? WithDefaultAssemblies( TechnologyEnvironment technology = TechnologyEnvironment.CSharpOnly, bool keepExisting = false, ProjectId? projectId = null, TargetFramework? targetFramework = null, bool minimal = false);
        Workspace? Workspace { get; }
        ProjectId? AddProject(string? projectName, string? projectPath);
        ProjectId? AddProject(ProjectInfo? projectInfo);
        ProjectId? ProjectId { get; }
        bool RegisterProjectReferences(string[]? projectReferences, ProjectId? projectId = null);
        bool RegisterProjectReferences(ProjectId[]? projectReferences, ProjectId? projectId = null);
        bool RemoveProject(ProjectId? projectId);
        void ReplaceCodeFile(string? file, string text, ProjectId projectId);
        bool SetProjectConditionals(string[]? conditionals, ProjectId? projectId = null);
        bool UnregisterProjectReferences(string[]? projectReferences, ProjectId? projectId = null);
        bool RegisterAssemblies(string[]? references, ProjectId? projectId = null, TargetFramework? targetFramework = null);
    }

    /// <summary>
    /// The completion repository of a Roslyn parser, as the parser calls it.
    /// </summary>
    public interface IRoslynRepository : ICodeCompletionRepository
    {
        DocumentId AddDocument(string fileName, SourceText text);
        DocumentId AddDocument(string fileName, string text);
        Task CodeCompletionAsync( System.Drawing.Point position, CodeCompletionArgs e, CancellationToken ct);
        Document Document { get; }
        DocumentId DocumentId { get; set; }
        ISymbol FindDeclaration(SemanticModel model, System.Drawing.Point position, bool includeCandidates = true);
        Task<IEnumerable<ISymbol>> FindImplementations( ISymbol symbol, CancellationToken cancellationToken);
        Task<IEnumerable<ReferencedSymbol>> FindReferencesAsync( ISymbol symbol, bool allDocuments, CancellationToken cancellationToken);
        IRange GetBreakpointStatementAtPosition(System.Drawing.Point position);
        Task<IList<ICodeFix>> GetCodeFixesAsync( ISyntaxError error, bool allDocuments, CancellationToken cancellationToken);
        Task<IList<ICodeRefactor>> GetCodeRefactorsAsync( System.Drawing.Point startPos, System.Drawing.Point endPos, bool allDocuments, CancellationToken cancellationToken);
        IRange GetDeclarationAt(System.Drawing.Point position);
        System.Drawing.Point GetPositionFromPos(SourceText text, int pos);
        IRange GetRangeAt(System.Drawing.Point position);
        IRange GetRangeAt(System.Drawing.Point position, IList<IRange> ranges);
        string GetSmartIndent(int index, bool autoIndent, bool useSpaces, int spacesInTab);
        string GetXmlComment();
        Task<bool> HasCodeFixesAsync( ISyntaxError error, bool allDocuments, CancellationToken cancellationToken);
        Task<bool> HasCodeRefactorsAsync( System.Drawing.Point startPos, System.Drawing.Point endPos, bool allDocuments, CancellationToken cancellationToken);
        bool IsCollapsible(SyntaxNode node, out string outlineText, out Microsoft.CodeAnalysis.Text.TextSpan span, bool checkStatements);
        bool IsCollapsible(IEnumerable<SyntaxTrivia> triviaList, out string outlineText, out Microsoft.CodeAnalysis.Text.TextSpan span);
        bool IsContentDivider(SyntaxNode node, out Microsoft.CodeAnalysis.Text.TextSpan span);
        bool IsStructureGuideNode(SyntaxNode node, out Microsoft.CodeAnalysis.Text.TextSpan span);
        SemanticModel Model { get; }
        bool ProcessAutoComplete(string text, System.Drawing.Point position, out string code);
        bool ProcessSnippetBody(string text, System.Drawing.Point position, out string code);
        string ProjectName { get; set; }
        bool RemoveDocument(string file);
        bool RemoveDocument(DocumentId documentId);
        bool RemoveDocument();
        bool ReplaceDocument(DocumentId documentId, string text);
        bool ReplaceDocument(DocumentId documentId, SourceText text);
        bool SmartFormat(ref System.Drawing.Point start, ref System.Drawing.Point end, bool useSpaces, int spacesInTab, bool extended, ITextUndoList operations);
        bool SmartFormat(ref System.Drawing.Point position, bool useSpaces, int spacesInTab, ITextUndoList operations);
        void AddFileReference(string assemblyLocation);
        void AddImageReference(byte[] assemblyImage);
        void RegisterAssemblies(string[] assemblies);
        bool RegisterAssembly(string name);
        void RegisterNamespaces(string[] nameSpaces, string rootNamespace = null);
        IRoslynSolution Solution { get; set; }
        void UnregisterAssemblies(string[] assemblies);
        bool UnregisterAssembly(string name);
        void RegisterDefaultAssemblies( TechnologyEnvironment technology = TechnologyEnvironment.Classic, bool keepExisting = false, bool minimal = false);
    }

    public interface ISignatureHelpProvider
    {
        /// <summary>
        /// Without an explicit token the call runs with default(CancellationToken), which can never
        /// be cancelled.
        /// </summary>
        ISignatureHelpItems GetItems(Document document, int position, SignatureHelpTriggerInfo triggerInfo, CancellationToken cancellationToken = default);
    }

    public interface ISignatureHelpItems
    {
        IList<SignatureHelpItem> Items { get; }

        TextSpan ApplicableSpan { get; }

        int ArgumentIndex { get; }

        int ArgumentCount { get; }

        string ArgumentName { get; }

        int? SelectedItemIndex { get; }
    }

    public interface IIndentationProvider
    {
        int GetIndent(Document document, int line, bool useSpaces, int spacesInTab, CancellationToken cancellationToken);
    }

    public interface ICodeFixServiceProvider
    {
        Task<IEnumerable<CodeFixCollection>> GetCodeFixes(Document document, TextSpan textSpan, Diagnostic diagnostic, bool allDocuments, CancellationToken cancellationToken);

        Task<bool> HasCodeFixes(Document document, TextSpan textSpan, Diagnostic diagnostic, bool allDocuments, CancellationToken cancellationToken);
    }

    public interface ICodeRefactoringServiceProvider
    {
        Task<IEnumerable<CodeRefactoring>> GetRefactoringsAsync(Document document, TextSpan textSpan, bool allDocuments, CancellationToken cancellationToken);

        Task<bool> HasCodeRefactors(Document document, TextSpan textSpan, bool allDocuments, CancellationToken cancellationToken);
    }

    public static class TextChangesExtensions
    {
        /// <summary>
        /// Turns changes made in two steps (oldChanges on text, then newChanges on that result) into
        /// changes on text.
        /// </summary>
        public static IList<TextChange> MergeChanges(SourceText text, IEnumerable<TextChange> oldChanges, IEnumerable<TextChange> newChanges)
        {
            // Applies the first round. WithChanges rejects overlapping changes, so each round must
            // hold non-overlapping spans.
            var first = text.WithChanges(oldChanges);
            // The spans of newChanges are counted in the text after oldChanges, not in the
            // original text.
            var second = first.WithChanges(newChanges);
            // Diffs the final text against the original, so the returned spans are counted in
            // text. For example, "abc" with X inserted at 1 gives "aXbc"; deleting "c" at 3 then
            // gives "aXb"; the result turns "abc" into "aXb".
            return second.GetTextChanges(text).ToList();
        }
    }

    /// <summary>
    /// Where a breakpoint on a C# line goes: the innermost statement, field or property initializer at the position.
    /// </summary>
    public static class CsStatements
    {
        public static bool TryGetBreakpointSpan(SyntaxTree tree, int position, CancellationToken cancellationToken, out TextSpan breakpointSpan)
        {
            var root = tree.GetRoot(cancellationToken);
            // The token that contains the position; its parent node is where the upward walk
            // starts.
            var node = root.FindToken(position).Parent;
            // Climbs toward the root, so the first match is the innermost node of an accepted
            // kind.
            for (; node != null; node = node.Parent)
            {
                // Blocks are skipped so that braces resolve to the statement that owns them. For
                // example, with the position on "1" in "int x = 1;", the walk goes from the
                // literal through the declarator and declaration to the LocalDeclarationStatement
                // and takes its span. ArrowExpressionClause covers "=> expr" bodies.
                if ((node is Cs.StatementSyntax && !(node is Cs.BlockSyntax)) || node is Cs.FieldDeclarationSyntax || node is Cs.ArrowExpressionClauseSyntax)
                {
                    // Span leaves out leading and trailing trivia, so indentation and comments
                    // around the node are not part of the breakpoint.
                    breakpointSpan = node.Span;
                    return true;
                }
            }
            // No ancestor matched, for example a position on a class name; the span is then the
            // default (start 0, length 0).
            breakpointSpan = default;
            return false;
        }
    }

    /// <summary>
    /// Where a breakpoint on a Visual Basic line goes: the innermost executable statement or field at the position.
    /// </summary>
    public static class VBStatements
    {
        public static bool TryGetBreakpointSpan(SyntaxTree tree, int position, CancellationToken cancellationToken, out TextSpan breakpointSpan)
        {
            var root = tree.GetRoot(cancellationToken);
            // Same walk as the C# helper, starting at the parent of the token that contains the
            // position.
            var node = root.FindToken(position).Parent;
            for (; node != null; node = node.Parent)
            {
                // Accepts executable statements and field declarations; the innermost match wins,
                // and its span leaves out trivia.
                if (node is Vb.ExecutableStatementSyntax || node is Vb.FieldDeclarationSyntax)
                {
                    breakpointSpan = node.Span;
                    return true;
                }
            }
            // Nothing matched up to the root; returns false with a zero span.
            breakpointSpan = default;
            return false;
        }
    }
}

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// A list member that inserts its text at a position of its own (such as an event handler stub).
    /// </summary>
    public class RoslynSpecialListMember : ListMember
    {
        public RoslynSpecialListMember(IListMembers owner)
            : base(owner)
        {
        }

        /// <summary>
        /// Plain auto-property; it is Point.Empty (0,0) until a caller sets it.
        /// </summary>
        public Point InsertPosition { get; set; }
    }
}
