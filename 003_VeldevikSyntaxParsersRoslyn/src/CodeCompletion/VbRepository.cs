/*
 * Supplies Visual Basic behaviour to the Roslyn-based repository: closing text for unfinished
 * blocks, brace and documentation-comment completion, outlining and structure-guide decisions,
 * keyword and identifier case correction during formatting, and naming of declaration and
 * quick-info nodes. Most members are overrides that the base RoslynRepository calls with syntax
 * nodes, tokens or trivia of the current document, and they answer by testing Roslyn VB syntax
 * kinds. Case correction runs through the nested CaseCorrection rewriter, which both
 * CreateFormattedDocument and PreProcessFormatChanges apply token by token within the span being
 * formatted. Two static switches, CorrectKeywordsCase and CorrectIdentifiersCase, are shared by
 * every instance and are read inside that rewriter.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CodeRefactorings;
using Microsoft.CodeAnalysis.Completion;
using Microsoft.CodeAnalysis.Host.Mef;
using Microsoft.CodeAnalysis.Text;
using Microsoft.CodeAnalysis.VisualBasic;
using Microsoft.CodeAnalysis.VisualBasic.Syntax;

using Veldevik.Common;
using Veldevik.Syntax;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Represents base repository implementation for Visual Basic.Net files.
    /// </summary>
    public class VbRepository : RoslynRepository
    {
        /// <summary>
        /// Kept alongside the copy given to the base class so RegisterDefaultNamespaces can hand
        /// namespace names to the solution under this repository's ProjectId; it may be null, in
        /// which case registration is skipped.
        /// </summary>
        private readonly IRoslynSolution roslynSolution;

        /// <summary>
        /// Initializes a new instance of the <see cref="VbRepository"/> class.
        /// </summary>
        /// <param name="owner">The parser object for which this repository is used.</param>
        /// <param name="roslynSolution">Solution for this project.</param>
        /// <param name="caseSensitive">Specifies whether the autocomplete is case sensitive.</param>
        public VbRepository(ISyntaxParser owner, IRoslynSolution roslynSolution, bool caseSensitive)
            : base(owner, roslynSolution, caseSensitive)
        {
            this.roslynSolution = roslynSolution;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the case of keywords must be corrected (default: <b>true</b>).
        /// </summary>
        public static bool CorrectKeywordsCase { get; set; } = true;

        /// <summary>
        /// Gets or sets a value indicating whether the case of identifiers must be corrected (default: <b>true</b>).
        /// </summary>
        public static bool CorrectIdentifiersCase { get; set; } = true;

        /// <inheritdoc/>
        public override bool ProcessAutoComplete(string text, Point position, out string code)
        {
            // code must be assigned on every path; it stays empty whenever no single error
            // diagnostic is found near the caret.
            code = string.Empty;

            // Walks up from the node at the caret to the nearest ancestor that carries
            // diagnostics, so an unfinished block is found even when the caret sits on an inner
            // statement.
            var node = GetIncompleteNode(position);

            if (node is not null)
            {
                var allDiagnostics = node.GetDiagnostics();

                // Hidden diagnostics are dropped so they cannot make a lone visible error look
                // like one of several.
                IEnumerable<Diagnostic> diagnostics = allDiagnostics.Where(t => t.Severity != DiagnosticSeverity.Hidden);

                // The cap applies only when positive. With a cap of 1, Take(1) leaves at most one
                // diagnostic, so the single-diagnostic test below passes whenever any visible
                // diagnostic exists; with no cap, two visible diagnostics make the method return
                // false.
                if (ParserConsts.MaxDiagnosticCount > 0)
                    diagnostics = diagnostics.Take(ParserConsts.MaxDiagnosticCount);

                // Completion is attempted only when exactly one diagnostic remains, and then only
                // if it is an error; a lone warning falls through to false.
                if (diagnostics.Count() == 1)
                {
                    foreach (var diagnostic in diagnostics)
                    {
                        if (diagnostic.Severity == DiagnosticSeverity.Error)
                        {
                            // The loop body runs at most once; GetCode decides from the diagnostic
                            // ID whether closing text is known.
                            return GetCode(diagnostic, out code);
                        }
                    }
                }
            }

            return false;
        }

        /// <inheritdoc/>
        public override bool SmartFormat(ref Point start, ref Point end, bool useSpaces, int spacesInTab,
            bool extended, ITextUndoList operations)
        {
            // The caller's end point is saved because the base formatter may move it through the
            // ref parameter.
            var oldEnd = end;

            var result = base.SmartFormat(ref start, ref end, useSpaces, spacesInTab, extended, operations);

            // When formatting recorded no undo steps the text did not change, so the original end
            // is restored and any moved end point is discarded.
            if (((ICollection<ITextUndo>)operations).Count == 0)
                end = oldEnd;

            return result;
        }

        /// <inheritdoc/>
        public override string GetXmlComment()
        {
            // Three apostrophes start a VB documentation comment; CompleteComment uses this both
            // to detect the trigger and, by its length, to place the start of the replaced text.
            return "'''";
        }

        /// <inheritdoc/>
        public override async Task CodeCompletionAsync(Point position, CodeCompletionArgs e, CancellationToken ct)
        {
            // Comment and brace completion are handled here; when either helper returns true the
            // request is finished, otherwise it falls through to the general completion of the
            // base class.
            switch (e.CompletionType)
            {
                case CodeCompletionType.Comment:
                    if (CompleteComment(position, e))
                        return;
                    break;
                case CodeCompletionType.Brace:
                    if (CompleteBrace(position, e))
                        return;
                    break;
            }

            await base.CodeCompletionAsync(position, e, ct);
        }

        /// <inheritdoc/>
        public override bool IsCollapsible(SyntaxNode node, out string outlineText, out TextSpan span,
            bool checkStatements)
        {
            // Default results are the whole node span with a plain ellipsis as outline text; kinds
            // not listed below keep them and return false.
            outlineText = "...";
            span = node.Span;

            bool result = false;
            // An empty span at offset 0 marks that no declaration was found, and the trimming step
            // after the switch is then skipped.
            TextSpan declaration = new TextSpan(0, 0);

            switch (node.Kind())
            {
                // Statement blocks are collapsible only when checkStatements is set, while the
                // declaration blocks further down are always collapsible.
                case SyntaxKind.SyncLockBlock:
                    SyncLockBlockSyntax sync = node as SyncLockBlockSyntax;
                    // The header may be missing in broken code; declaration then stays empty and
                    // the whole block folds.
                    if (!sync.SyncLockStatement.IsMissing)
                        declaration = sync.SyncLockStatement.SyncLockKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.SimpleDoLoopBlock:
                case SyntaxKind.DoWhileLoopBlock:
                case SyntaxKind.DoLoopUntilBlock:
                    DoLoopBlockSyntax doBlock = node as DoLoopBlockSyntax;
                    if (!doBlock.DoStatement.IsMissing)
                        declaration = doBlock.DoStatement.DoKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.ForBlock:
                    ForBlockSyntax forBlock = (ForBlockSyntax)node;
                    declaration = forBlock.ForStatement.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.ForEachBlock:
                    ForEachBlockSyntax forEachBlock = node as ForEachBlockSyntax;
                    if (!forEachBlock.ForEachStatement.IsMissing)
                        declaration = forEachBlock.ForEachStatement.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.SelectBlock:
                    SelectBlockSyntax selectBlock = (SelectBlockSyntax)node;
                    declaration = selectBlock.SelectStatement.SelectKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.TryBlock:
                    TryBlockSyntax tryBlock = (TryBlockSyntax)node;
                    declaration = tryBlock.TryStatement.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.WhileBlock:
                    WhileBlockSyntax whileBlock = (WhileBlockSyntax)node;
                    declaration = whileBlock.WhileStatement.WhileKeyword.Span;
                    result = checkStatements;
                    break;

                // With and Using blocks record no declaration, so their folded region is the whole
                // block, header included.
                case SyntaxKind.WithBlock:
                    WithBlockSyntax withBlock = (WithBlockSyntax)node;
                    result = checkStatements;
                    break;

                case SyntaxKind.UsingBlock:
                    UsingBlockSyntax usingBlock = (UsingBlockSyntax)node;
                    result = checkStatements;
                    break;

                case SyntaxKind.MultiLineIfBlock:
                    MultiLineIfBlockSyntax ifBlock = (MultiLineIfBlockSyntax)node;
                    declaration = ifBlock.IfStatement.Span;
                    result = checkStatements;
                    break;

                // Namespaces keep only their name outside the fold, properties and events only
                // their identifier, while types, methods and accessors keep their whole header
                // statement visible.
                case SyntaxKind.NamespaceBlock:
                    NamespaceBlockSyntax namespaceBlock = (NamespaceBlockSyntax)node;
                    declaration = namespaceBlock.NamespaceStatement.Name.Span;
                    result = true;
                    break;

                case SyntaxKind.EnumBlock:
                    EnumBlockSyntax enumBlock = (EnumBlockSyntax)node;
                    declaration = enumBlock.EnumStatement.Span;
                    result = true;
                    break;

                case SyntaxKind.ClassBlock:
                case SyntaxKind.InterfaceBlock:
                case SyntaxKind.StructureBlock:
                    TypeBlockSyntax typeBlock = (TypeBlockSyntax)node;
                    declaration = typeBlock.BlockStatement.Span;
                    result = true;
                    break;

                case SyntaxKind.FunctionBlock:
                case SyntaxKind.SubBlock:
                case SyntaxKind.ConstructorBlock:
                    MethodBlockBaseSyntax methodBlock = (MethodBlockBaseSyntax)node;
                    declaration = methodBlock.BlockStatement.Span;
                    result = true;
                    break;

                case SyntaxKind.PropertyBlock:
                    PropertyBlockSyntax propertyBlock = (PropertyBlockSyntax)node;
                    declaration = propertyBlock.PropertyStatement.Identifier.Span;
                    result = true;
                    break;

                case SyntaxKind.EventBlock:
                    EventBlockSyntax eventBlock = (EventBlockSyntax)node;
                    declaration = eventBlock.EventStatement.Identifier.Span;
                    result = true;
                    break;

                case SyntaxKind.GetAccessorBlock:
                case SyntaxKind.SetAccessorBlock:
                    AccessorBlockSyntax accessorBlock = (AccessorBlockSyntax)node;
                    declaration = accessorBlock.BlockStatement.Span;
                    result = true;
                    break;
            }

            // The folded region starts right after the declaration and ends where the node ends.
            // Example: node span 10..60 (length 50) and declaration 10..30 give start 30 and
            // length 50 - (30 - 10) = 30, that is 30..60.
            if (result)
            {
                if (declaration.Start != 0 || declaration.Length != 0)
                {
                    span = new TextSpan(declaration.Start + declaration.Length,
                        span.Length - ((declaration.Start + declaration.Length) - span.Start));
                }
            }

            return result;
        }

        /// <inheritdoc/>
        public override bool IsCollapsible(IEnumerable<SyntaxTrivia> triviaList, out string outlineText, out TextSpan span)
        {
            // The region spans from the earliest to the latest comment in the list, measured by
            // full span; other trivia kinds such as whitespace are passed over.
            outlineText = string.Empty;
            bool result = false;
            span = new TextSpan(0, 0);
            int spanStart = -1;
            int spanEnd = -1;

            foreach (var trivia in triviaList)
            {
                switch (trivia.Kind())
                {
                    case SyntaxKind.CommentTrivia:
                    case SyntaxKind.DocumentationCommentTrivia:

                        // A documentation comment always replaces the outline text, even one set
                        // by an earlier plain comment; a plain comment sets it only while it is
                        // still empty. For a plain comment followed by a ''' block, the summary
                        // wins.
                        if (trivia.IsKind(SyntaxKind.DocumentationCommentTrivia))
                        {
                            outlineText = GetCommentSummary(trivia);
                        }
                        else if (string.IsNullOrEmpty(outlineText))
                        {
                            outlineText = GetFirstLineComment(trivia);
                        }

                        result = true;

                        // -1 means no comment yet; after that the bounds only widen. Comments at
                        // 5..20 and 21..40 give spanStart 5 and spanEnd 40.
                        spanStart = spanStart == -1 ? trivia.FullSpan.Start : Math.Min(spanStart, trivia.FullSpan.Start);
                        spanEnd = spanEnd == -1 ? trivia.FullSpan.End : Math.Max(spanEnd, trivia.FullSpan.End);

                        break;
                }
            }

            if (result)
            {
                // An empty result from the helpers is replaced by a plain ellipsis.
                if (string.IsNullOrEmpty(outlineText))
                    outlineText = "...";

                span = new TextSpan(spanStart, spanEnd - spanStart);
            }

            return result;
        }

        /// <inheritdoc/>
        public override bool IsStructureGuideNode(SyntaxNode node, out TextSpan span)
        {
            // Each supported block gets a guide line only when its option is on and its closing
            // statement exists in the text, so no guide is drawn for a block still being typed.
            // Declaration kinds depend on DeclarationGuideLines, statement kinds on
            // StatementsGuideLines.
            span = node.Span;

            switch (node.Kind())
            {
                case SyntaxKind.ClassBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    ClassBlockSyntax classNode = node as ClassBlockSyntax;
                    return classNode != null && !classNode.EndBlockStatement.IsMissing;

                case SyntaxKind.StructureBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    StructureBlockSyntax structureNode = node as StructureBlockSyntax;
                    return structureNode != null && !structureNode.EndBlockStatement.IsMissing;

                case SyntaxKind.InterfaceBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    InterfaceBlockSyntax interfaceNode = node as InterfaceBlockSyntax;
                    return interfaceNode != null && !interfaceNode.EndBlockStatement.IsMissing;

                case SyntaxKind.EnumBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    EnumBlockSyntax enumNode = node as EnumBlockSyntax;
                    return enumNode != null && !enumNode.EndEnumStatement.IsMissing;

                case SyntaxKind.NamespaceBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    NamespaceBlockSyntax namespaceNode = node as NamespaceBlockSyntax;
                    return namespaceNode != null && !namespaceNode.EndNamespaceStatement.IsMissing;

                case SyntaxKind.SubBlock:
                case SyntaxKind.FunctionBlock:
                case SyntaxKind.ConstructorBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    MethodBlockBaseSyntax methodNode = node as MethodBlockBaseSyntax;
                    return methodNode != null && !methodNode.EndBlockStatement.IsMissing;

                case SyntaxKind.PropertyBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    PropertyBlockSyntax propertyNode = node as PropertyBlockSyntax;
                    return propertyNode != null && !propertyNode.EndPropertyStatement.IsMissing;

                case SyntaxKind.EventBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    EventBlockSyntax eventNode = node as EventBlockSyntax;
                    return eventNode != null && !eventNode.EndEventStatement.IsMissing;

                case SyntaxKind.GetAccessorBlock:
                case SyntaxKind.SetAccessorBlock:

                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    AccessorBlockSyntax accessorNode = node as AccessorBlockSyntax;
                    return accessorNode != null && !accessorNode.EndBlockStatement.IsMissing;

                // For these Do blocks the closing Loop statement is the part that must be present.
                case SyntaxKind.DoLoopUntilBlock:
                case SyntaxKind.DoLoopWhileBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    DoLoopBlockSyntax doNode = node as DoLoopBlockSyntax;
                    return doNode != null && !doNode.LoopStatement.IsMissing;

                // For and For Each blocks need their Next statement before a guide is shown.
                case SyntaxKind.ForBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    ForBlockSyntax forNode = node as ForBlockSyntax;
                    return forNode != null && !forNode.NextStatement.IsMissing;

                case SyntaxKind.ForEachBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    ForEachBlockSyntax forEachNode = node as ForEachBlockSyntax;
                    return forEachNode != null && !forEachNode.NextStatement.IsMissing;

                case SyntaxKind.SelectBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    SelectBlockSyntax selectNode = node as SelectBlockSyntax;
                    return selectNode != null && !selectNode.EndSelectStatement.IsMissing;

                case SyntaxKind.TryBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    TryBlockSyntax tryNode = node as TryBlockSyntax;
                    return tryNode != null && !tryNode.EndTryStatement.IsMissing;

                case SyntaxKind.MultiLineIfBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    MultiLineIfBlockSyntax ifNode = node as MultiLineIfBlockSyntax;
                    return ifNode != null && !ifNode.EndIfStatement.IsMissing;

                case SyntaxKind.WhileBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    WhileBlockSyntax whileNode = node as WhileBlockSyntax;
                    return whileNode != null && !whileNode.EndWhileStatement.IsMissing;

                case SyntaxKind.UsingBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    UsingBlockSyntax usingNode = node as UsingBlockSyntax;
                    return usingNode != null && !usingNode.EndUsingStatement.IsMissing;

                case SyntaxKind.WithBlock:

                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                   WithBlockSyntax withNode = node as WithBlockSyntax;
                    return withNode != null && !withNode.EndWithStatement.IsMissing;

                // Kinds not listed, such as single-line statements, never get a guide.
                default:
                    return false;
            }
        }

        /// <inheritdoc/>
        public override bool IsContentDivider(SyntaxNode node, out TextSpan span)
        {
            // Only End statements of structures, interfaces, classes, namespaces, Subs, Functions
            // and properties can be dividers, and node.Parent is the block they close. The divider
            // is left out when IsLastContentNode judges that block to be last in its own parent.
            span = node.Span;

            switch (node.Kind())
            {
                case SyntaxKind.EndStructureStatement:
                case SyntaxKind.EndInterfaceStatement:
                case SyntaxKind.EndClassStatement:
                case SyntaxKind.EndNamespaceStatement:
                case SyntaxKind.EndSubStatement:
                case SyntaxKind.EndFunctionStatement:
                case SyntaxKind.EndPropertyStatement:
                    return !IsLastContentNode(node.Parent);
            }

            return false;
        }

        /// <inheritdoc/>
        public override void RegisterDefaultNamespaces(
            TechnologyEnvironment technology = TechnologyEnvironment.WinForms)
        {
            // Names come from a comma- or space-separated list; RemoveEmptyEntries drops the gaps,
            // so "System, System.Linq" yields two names rather than three. For a technology other
            // than WinForms or WPF, namespaces remains null.
            string[] namespaces = null;

            switch (technology)
            {
                case TechnologyEnvironment.WinForms:
                    namespaces = ParserConsts.DefaultWinFormsNamespaces.Split(new char[] { ',', ' ' },
                        StringSplitOptions.RemoveEmptyEntries);
                    break;

                case TechnologyEnvironment.WPF:
                    namespaces = ParserConsts.DefaultWPFNamespaces.Split(new char[] { ',', ' ' },
                        StringSplitOptions.RemoveEmptyEntries);
                    break;
            }

            // Registration needs a solution; without one the call does nothing.
            if (roslynSolution != null)
                roslynSolution.RegisterNamespaces(namespaces, this.ProjectId);
        }

        /// <inheritdoc/>
        public class CaseCorrection : VisualBasicSyntaxRewriter
        {
            /// <summary>
            /// Only tokens overlapping span are corrected; model resolves identifiers to symbols
            /// whose names supply the expected casing.
            /// </summary>
            private TextSpan span;
            private SemanticModel model;

            /// <summary>
            /// Initializes a new instance of the <see cref="CaseCorrection"/> class.
            /// </summary>
            /// <param name="model">The model of checked code.</param>
            /// <param name="span">The <see cref="TextSpan"/> value of checked area.</param>
            public CaseCorrection(SemanticModel model, TextSpan span)
                : base(visitIntoStructuredTrivia: false)
            {
                this.model = model;
                this.span = span;
            }

            /// <inheritdoc/>
            public override SyntaxToken VisitToken(SyntaxToken token)
            {
                // Tokens outside the span pass through to the base rewriter unchanged. Keywords
                // and contextual keywords are checked first, then plain identifiers.
                if (token.Span.IntersectsWith(span))
                {
                    if (SyntaxFacts.IsKeywordKind(token.Kind()) || SyntaxFacts.IsContextualKeyword(token.Kind()))
                    {
                        return VisitKeyword(token);
                    }

                    if (token.IsKind(SyntaxKind.IdentifierToken))
                    {
                        return VisitIdentifier(token);
                    }
                }

                return base.VisitToken(token);
            }

            private SyntaxToken VisitIdentifier(SyntaxToken token)
            {
                // The global switch and a missing token, one the parser inserted with no text,
                // both leave the token as it is.
                if (!VbRepository.CorrectIdentifiersCase)
                    return token;

                if (token.IsMissing)
                    return token;

                // The symbol is looked up through the token's parent node; because of the
                // null-conditional call the result is a nullable SymbolInfo, checked before use.
                var info = model?.GetSymbolInfo(token.Parent);

                if (info == null)
                    return token;

                string s = info.HasValue ? info.GetValueOrDefault().Symbol?.Name : null;

                if (!string.IsNullOrWhiteSpace(s))
                {
                    var existed = token.ToString();

                    // Only a difference in case is corrected. Example: text "console" with symbol
                    // name "Console" becomes "Console" with the original trivia; text "Consol"
                    // differs by more than case and is kept.
                    if (s != existed)
                    {
                        if (s.Equals(existed, StringComparison.OrdinalIgnoreCase))
                        {
                            return SyntaxFactory.Identifier(token.LeadingTrivia, s, token.TrailingTrivia);
                        }
                    }
                }

                return token;
            }

            private SyntaxToken VisitKeyword(SyntaxToken token)
            {
                if (!VbRepository.CorrectKeywordsCase)
                    return token;

                if (token.IsMissing)
                    return token;

                var existed = token.ToString();

                // GetText gives the fixed spelling of the token kind, so "end" or "END" is rebuilt
                // as "End" with the same kind and trivia. Kinds without fixed text yield an empty
                // string and are skipped.
                var k = SyntaxFacts.GetText(token.Kind());

                if (!string.IsNullOrWhiteSpace(k) && existed != k)
                {
                    return SyntaxFactory.Token(token.LeadingTrivia, token.Kind(), token.TrailingTrivia, k);
                }

                return token;
            }
        }
        
        /// <inheritdoc/>
        protected override bool IsValidReferenceToken(SyntaxToken token)
        {
            // Non-keyword tokens qualify, and among keywords only predefined type names such as
            // Integer or String do.
            return !SyntaxFacts.IsKeywordKind(token.Kind()) || SyntaxFacts.IsPredefinedType(token.Kind());
        }

        /// <inheritdoc/>
        protected override SyntaxNode GetDeclarationNode(SyntaxNode node, int pos)
        {
            // When the node is the type name inside a New expression, the whole object creation is
            // used instead, so for New Foo() the result is the creation expression rather than
            // just Foo.
            ObjectCreationExpressionSyntax objectCreation = node.Parent as ObjectCreationExpressionSyntax;
            if (objectCreation != null && objectCreation.Type == node)
            {
                return objectCreation;
            }

            return node;
        }

        /// <summary>
        /// Adds braces pair.
        /// </summary>
        /// <param name="position">The position of completion.</param>
        /// <param name="e">The instance containing the event data.</param>
        /// <returns>true if operation has been accepted; otherwise false.</returns>
        protected virtual bool CompleteBrace(Point position, CodeCompletionArgs e)
        {
            // Document, text and tree come from the repository's current state; without them no
            // brace is added.
            if (!GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return false;
            // Looks at the character just before the caret, which is the brace or quote just
            // typed; X is clamped at 0 so a caret at line start does not go negative.
            var pos = GetPosFromPosition(text, new Point(Math.Max(position.X - 1, 0), position.Y));

            var root = tree.GetRoot();

            var leftToken = root.FindToken(pos);

            var add = string.Empty;

            if (leftToken.IsKind(SyntaxKind.StringLiteralToken))
            {
                // The looked-up offset at or before the literal's start means the quote just typed
                // opens the string, so a closing quote is added after the caret marker. A quote
                // typed inside an existing literal lies past its start and adds nothing.
                if (pos <= leftToken.SpanStart)
                {
                    add = $"{SyntaxConsts.DefaultCaretAndSelectSymbol}\"";
                }
            }
            else
            if (leftToken.IsKind(SyntaxKind.OpenParenToken))
            {
                // A closing parenthesis is added unless one already follows directly on the same
                // line. Example: typing "(" before ")" adds nothing, but when a line break follows
                // the "(" the ")" is added even if the next token is a ")" on a later line.
                var nextToken = leftToken.GetNextToken();
                bool isParenToken = nextToken.IsKind(SyntaxKind.CloseParenToken);
                bool hasLineBreak = HasLineBreak(leftToken);

                if (!isParenToken || hasLineBreak)
                {
                    add = $"{SyntaxConsts.DefaultCaretAndSelectSymbol})";
                }
            }

            if (!string.IsNullOrEmpty(add))
            {
                // Start and end are both the caret, so the brace text is inserted without
                // replacing anything.
                e.EndPosition = position;
                e.StartPosition = position;
                e.Provider = new BraceInfo();
                ((BraceInfo)e.Provider).Brace = add;
                e.SelIndex = 0;
                e.Interval = 0;
                e.NeedShow = true;

                return true;
            }

            return false;

            // Only the open parenthesis's own trailing trivia is checked; a CR or LF there means
            // the line ends right after it.
            bool HasLineBreak(SyntaxToken token)
            {
                if (token.HasTrailingTrivia)
                {
                    var s = token.TrailingTrivia.ToString();
                    return s.Contains("\r") || s.Contains("\n");
                }

                return false;
            }
        }

        /// <summary>
        /// Adds comment template.
        /// </summary>
        /// <param name="position">The position of completion.</param>
        /// <param name="e">The instance containing the event data.</param>
        /// <returns>true if operation has been accepted; otherwise false.</returns>
        protected virtual bool CompleteComment(Point position, CodeCompletionArgs e)
        {
            if (!GetDocumentTextAndTree(out Document document, out SourceText text, out SyntaxTree tree))
                return false;

            // comment is the ''' prefix and pos is the caret offset in the text.
            string comment = GetXmlComment();
            int pos = GetPosFromPosition(text, position);

            var t = tree.GetRoot().FindTrivia(pos);

            // The caret offset must equal the start of the trivia found there, and that trivia
            // must be documentation comment trivia; an empty prefix or a negative offset stops the
            // attempt.
            if (comment != string.Empty && pos >= 0 && pos == t.SpanStart && IsXmlCommentArea(t))
            {
                // Leading trivia belongs to the first token after it, so the declaration being
                // documented is that token's parent; templates are built only for declaration
                // statements.
                var token = tree.GetRoot().FindToken(pos);
                var node = token.Parent as DeclarationStatementSyntax;
                if (node != null)
                {
                    var template = GetCommentTemplateForNode(node, comment);
                    if (template != string.Empty)
                    {
                        e.EndPosition = position;
                        // Start moves back by the prefix length, e.g. caret X 7 with ''' gives 4,
                        // so the typed prefix is replaced by the template; it is clamped at 0.
                        e.StartPosition = new Point(Math.Max(0, position.X - comment.Length), position.Y);
                        e.Provider = new CommentInfo();
                        ((CommentInfo)e.Provider).Text = template;
                        e.SelIndex = 0;
                    }
                }

                // true is returned once the trivia test passes, even when no template was set, so
                // CodeCompletionAsync stops without running base completion.
                return true;
            }

            return false;
        }

        /// <summary>
        /// Determines whether node represents block of statement.
        /// </summary>
        /// <param name="text"><see cref="SourceText"/> object reference.</param>
        /// <param name="node"><see cref="SyntaxNodeOrToken"/> node.</param>
        /// <param name="ranges">An collection of <see cref="IRange"/> objects.</param>
        /// <param name="kinds">An array of <see cref="SyntaxKind"/> values.</param>
        protected virtual void ProcessStatementRange(SourceText text, SyntaxNodeOrToken node,
            IList<IRange> ranges, SyntaxKind[] kinds)
        {
            // Depth-first over every child node and token; each one whose kind is listed adds its
            // span, so nested matching blocks add their own ranges as well as the outer one.
            if (kinds.Contains(node.Kind()))
                AddRange(text, node.Span, ranges);

            foreach (var child in node.ChildNodesAndTokens())
            {
                ProcessStatementRange(text, child, ranges, kinds);
            }
        }

        /// <summary>
        /// Adds range between <see cref="TextSpan"/> indexes.
        /// </summary>
        /// <param name="text">Source code text.</param>
        /// <param name="span">The text span.</param>
        /// <param name="ranges">The ranges collection.</param>
        protected virtual void AddRange(SourceText text, TextSpan span, IList<IRange> ranges)
        {
            // Empty spans add nothing. Offsets are converted to points, so a span 5..12 gives a
            // range between the points of offsets 5 and 12.
            if (span.IsEmpty)
                return;

            Point start = this.GetPositionFromPos(text, span.Start);
            Point end = this.GetPositionFromPos(text, span.End);

            ranges.Add(new Veldevik.Common.Range(start, end));
        }

        /// <summary>
        /// Concatenates spans.
        /// </summary>
        /// <param name="spans">Spans.</param>
        /// <returns>The <see cref="TextSpan"/> value.</returns>
        protected virtual TextSpan ConcatSpans(TextSpan[] spans)
        {
            // start keeps the first non-zero start seen; end becomes the length from that start to
            // the current span's end, so the last span decides the end. Example: (10,5) then
            // (20,5) give start 10 and length 25 - 10 = 15. A first span starting at 0 leaves
            // start at 0, so the next span's start is taken; no spans give (0,0).
            int start = 0;
            int end = 0;

            foreach (var span in spans)
            {
                start = start == 0 ? span.Start : start;
                end = start != 0 ? span.End - start : 0;
            }

            return new TextSpan(start, end);
        }

        /// <inheritdoc/>
        protected override Document CreateFormattedDocument(Document document, SyntaxNode newRoot,
            TextSpan span, bool useSpaces, int spacesInTab)
        {
            // Case correction here depends on the NoCorrectWordCase flag in the owner's options;
            // without an owner or the flag, newRoot goes to the base formatter unchanged.
            if (Owner != null && (Owner.Options & ParserOptions.NoCorrectWordCase) > 0)
            {
                var tokens = newRoot.DescendantTokens(span);
                if (tokens.Any())
                {
                    // The new root is placed in a document so a semantic model can be built for
                    // it; cached root and model are used when present, otherwise the async calls
                    // are waited on.
                    var validDocument = document.WithSyntaxRoot(newRoot);

                    if (!validDocument.TryGetSyntaxRoot(out var validRoot))
                        validRoot = validDocument.GetSyntaxRootAsync().Result;

                    if (!validDocument.TryGetSemanticModel(out var semanticModel))
                        semanticModel = validDocument.GetSemanticModelAsync().Result;

                    CaseCorrection checker = new CaseCorrection(semanticModel, span);

                    {
                        // Tokens are taken again from validRoot because the semantic model
                        // resolves only nodes of its own tree.
                        tokens = validRoot.DescendantTokens(span);
                        // Replacements are keyed by the original token so ReplaceTokens can map
                        // each one to its corrected copy in a single pass.
                        Dictionary<SyntaxToken, SyntaxToken> replacements = new Dictionary<SyntaxToken, SyntaxToken>();
                        foreach (var token in tokens)
                        {
                            var newToken = checker.VisitToken(token);
                            if (newToken != token)
                            {
                                replacements[token] = newToken;
                            }
                        }

                        if (replacements.Count > 0)
                        {
                            // The rewritten tree is built from validRoot, the same tree the keys
                            // came from.
                            newRoot = validRoot.ReplaceTokens(replacements.Keys, (token, _) => replacements[token]);
                        }
                    }
                }
            }

            // The base formatter runs in every case, with or without the corrected root.
            return base.CreateFormattedDocument(document, newRoot, span, useSpaces, spacesInTab);
        }

        /// <inheritdoc/>
        protected override IEnumerable<TextChange> PreProcessFormatChanges(Document document, SyntaxTree tree,
            SourceText text, TextSpan span)
        {
            // Stays null when no token changes, including when the option flag is unset.
            IList<TextChange> result = null;

            if (Owner != null && (Owner.Options & ParserOptions.NoCorrectWordCase) > 0)
            {
                var root = tree.GetRoot();
                var tokens = root.DescendantTokens(span);

                if (tokens.Any())
                {
                    // The cached model is used if present, otherwise the async call is waited on.
                    if (!document.TryGetSemanticModel(out var semanticModel))
                        semanticModel = document.GetSemanticModelAsync().Result;

                    CaseCorrection checker = new CaseCorrection(semanticModel, span);

                    foreach (var token in tokens)
                    {
                        var newToken = checker.VisitToken(token);
                        if (newToken != token)
                        {
                            result ??= new List<TextChange>();
                            // Each corrected token becomes a text change over its own span holding
                            // the corrected text, e.g. "dim" at 40..43 becomes "Dim" over 40..43.
                            result.Add(new TextChange(token.Span, newToken.ValueText));
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Returns a value indicating whether the specified node is the last content node.
        /// </summary>
        /// <param name="node">Node to check.</param>
        /// <returns>True if node is the last content node; otherwise false.</returns>
        protected bool IsLastContentNode(SyntaxNode node)
        {
            // IsContentDivider passes the block that an End statement closes. That block counts as
            // last when its parent is a block kind and it is the next-to-last child node of that
            // parent; a null node or a root without parent gives false.
            var parent = node?.Parent;
            if (parent is not null)
            {
                // IsBlockNode in this class ignores the position argument.
                if (IsBlockNode(parent, node.Span.End))
                {
                    // Example: children [ClassStatement, SubBlock A, SubBlock B,
                    // EndClassStatement] have count 4, and index 4 - 2 = 2 holds B, so B is last
                    // and A is not. A parent with one child gives false.
                    var children = parent.ChildNodes();
                    if (children.Count() > 1 && children.ElementAt(children.Count() - 2) == node)
                        return true;
                }
            }

            return false;
        }

        /// <inheritdoc/>
        protected override bool IsBlockSyntax(SyntaxNode node)
        {
            // Type tests rather than kinds, so any subtype of a listed base type matches too, e.g.
            // every method-like block through MethodBlockBaseSyntax.
            return node is AccessorBlockSyntax
                            || node is CaseBlockSyntax
                            || node is ClassBlockSyntax
                            || node is ConstructorBlockSyntax
                            || node is DoLoopBlockSyntax
                            || node is EndBlockStatementSyntax
                            || node is EnumBlockSyntax
                            || node is EventBlockSyntax
                            || node is ForBlockSyntax
                            || node is InterfaceBlockSyntax
                            || node is MethodBlockBaseSyntax
                            || node is MethodBlockSyntax
                            || node is ModuleBlockSyntax
                            || node is MultiLineIfBlockSyntax
                            || node is NamespaceBlockSyntax
                            || node is OperatorBlockSyntax
                            || node is PropertyBlockSyntax
                            || node is SelectBlockSyntax
                            || node is StructureBlockSyntax
                            || node is SyncLockBlockSyntax
                            || node is TryBlockSyntax
                            || node is TypeBlockSyntax
                            || node is UsingBlockSyntax
                            || node is WhileBlockSyntax
                            || node is WithBlockSyntax;
        }

        /// <inheritdoc/>
        protected override bool IsIndentNode(SyntaxNode node, int pos)
        {
            // Case and Case Else statements are added to the base indent rule so the lines under
            // each case are indented.
            return base.IsIndentNode(node, pos) || node.IsKind(SyntaxKind.CaseStatement)
                || node.IsKind(SyntaxKind.CaseElseStatement);
        }

        /// <inheritdoc/>
        protected override bool IsBlockNode(SyntaxNode node, int pos)
        {
            // Only the kind decides. IfStatement is listed along with the block kinds.
            var kind = node.Kind();

            switch (kind)
            {
                case SyntaxKind.NamespaceBlock:
                case SyntaxKind.ClassBlock:
                case SyntaxKind.StructureBlock:
                case SyntaxKind.InterfaceBlock:
                case SyntaxKind.EnumBlock:
                case SyntaxKind.FunctionBlock:
                case SyntaxKind.SubBlock:
                case SyntaxKind.ConstructorBlock:
                case SyntaxKind.GetAccessorBlock:
                case SyntaxKind.SetAccessorBlock:
                case SyntaxKind.PropertyBlock:
                case SyntaxKind.EventBlock:
                case SyntaxKind.WhileBlock:
                case SyntaxKind.MultiLineIfBlock:
                case SyntaxKind.ElseIfBlock:
                case SyntaxKind.IfStatement:
                case SyntaxKind.TryBlock:
                case SyntaxKind.SimpleDoLoopBlock:
                case SyntaxKind.DoWhileLoopBlock:
                case SyntaxKind.DoUntilLoopBlock:
                case SyntaxKind.DoLoopUntilBlock:
                case SyntaxKind.DoLoopWhileBlock:
                case SyntaxKind.ForBlock:
                case SyntaxKind.ForEachBlock:
                case SyntaxKind.SelectBlock:
                case SyntaxKind.CaseBlock:
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Gets the template of comment.
        /// </summary>
        /// <param name="node">VB.Net node with declaration.</param>
        /// <param name="comment">Comment start.</param>
        /// <returns>Template of comment.</returns>
        protected virtual string GetCommentTemplateForNode(VisualBasicSyntaxNode node, string comment)
        {
            // Builds the template line by line with CRLF separators: summary open tag, a line
            // holding the caret symbol, summary close tag, then one param line per parameter, then
            // a returns line when the method body returns. Each line starts with the comment
            // prefix and a space.
            var sb = new StringBuilder();
            sb.Append(comment + " " + string.Format(ParserConsts.XmlTag, "summary"));
            sb.Append("\r\n");
            sb.Append(comment + $" {SyntaxConsts.DefaultCaretSymbol}");
            sb.Append("\r\n");
            sb.Append(comment + " " + string.Format(ParserConsts.XmlEndTag, "summary".ToLower()));

            if (node is MethodBaseSyntax)
            {
                // Only MethodBaseSyntax declarations get param lines; ParameterList can be null
                // for a VB method written without parentheses.
                var parList = ((MethodBaseSyntax)node).ParameterList;
                if (parList != null)
                {
                    var pars = parList.Parameters;
                    foreach (var parameter in pars)
                    {
                        sb.Append("\r\n");
                        sb.Append(comment + " " + string.Format(ParserConsts.XmlComplexTag, "param",
                            "name", parameter.Identifier));
                    }
                }

                // The returns line needs a method statement inside a method block and a Return
                // among the block's top-level statements; a Return nested inside If or a loop is
                // not seen. Example: Function Add(a, b) with a top-level Return gives three
                // summary lines, two param lines and a returns line.
                if (node is MethodStatementSyntax && node.Parent is MethodBlockSyntax)
                {
                    var methodBody = ((MethodBlockSyntax)node.Parent).Statements;
                    foreach (var statement in methodBody)
                    {
                        if (statement is ReturnStatementSyntax)
                        {
                            sb.Append("\r\n");
                            sb.Append(comment + " " + string.Format(ParserConsts.XmlTag, "returns"));
                            sb.Append(string.Format(ParserConsts.XmlEndTag, "returns"));
                            break;
                        }
                    }
                }
            }

            return sb.ToString();
        }

        /// <inheritdoc/>
        protected override bool IsDeclarationNode(ref SyntaxNode node)
        {
            // Kinds in the first two groups are declarations as they stand, and node is not
            // changed.
            switch (node.Kind())
            {
                case SyntaxKind.NamespaceBlock:
                case SyntaxKind.ClassBlock:
                case SyntaxKind.StructureBlock:
                case SyntaxKind.InterfaceBlock:
                case SyntaxKind.EnumBlock:
                case SyntaxKind.EnumMemberDeclaration:
                case SyntaxKind.FunctionBlock:
                case SyntaxKind.SubBlock:
                case SyntaxKind.ConstructorBlock:
                case SyntaxKind.PropertyBlock:
                case SyntaxKind.EventBlock:
                case SyntaxKind.DelegateSubStatement:
                case SyntaxKind.DelegateFunctionStatement:
                case SyntaxKind.EventStatement:
                case SyntaxKind.PropertyStatement:
                case SyntaxKind.VariableDeclarator:
                    return true;
                case SyntaxKind.FunctionStatement:
                case SyntaxKind.SubStatement:
                case SyntaxKind.SubNewStatement:
                case SyntaxKind.Parameter:
                    return true;
                // A type header is replaced by its parent block and checked again, so the caller
                // receives the whole block.
                case SyntaxKind.StructureStatement:
                case SyntaxKind.InterfaceStatement:
                case SyntaxKind.ClassStatement:
                case SyntaxKind.EnumStatement:
                    if (node.Parent != null)
                    {
                        node = node.Parent;
                        return IsDeclarationNode(ref node);
                    }
                    break;
                // A name inside a parameter moves node to the parameter. Any other parent is
                // checked through a local copy, so the result tells whether the parent is a
                // declaration while the caller's node stays the identifier; e.g. x in Dim x As
                // Integer returns true through its VariableDeclarator.
                case SyntaxKind.ModifiedIdentifier:
                    if (node.Parent != null)
                    {
                        if (node.Parent.IsKind(SyntaxKind.Parameter))
                        {
                            node = node.Parent;
                            return true;
                        }
                        else
                        {
                            var par = node.Parent;
                            return IsDeclarationNode(ref par);
                        }
                    }
                    break;
            }

            return false;
        }

        /// <inheritdoc/>
        protected override string GetNodeName(SyntaxNode node)
        {
            SyntaxToken token = default(SyntaxToken);

            // Falls back to the node's trimmed source text when no name token is found.
            if (FindNameToken(node, ref token))
            {
                return token.Text;
            }
            else
            {
                return node.ToString().Trim();
            }
        }

        /// <inheritdoc/>
        protected override bool HasSnippetMembers(string language)
        {
            return true;
        }

        /// <inheritdoc/>
        protected override bool CanProvideCodeCompletion(SyntaxNode root, int position)
        {
            // Completion is offered only outside comments and string literals.
            return !IsCommentArea(root, position) && !IsStringArea(root, position);
        }

        /// <inheritdoc/>
        protected override string GetQuickInfoName(SyntaxNode node)
        {
            // For the name part of a member access the whole access expression is named instead;
            // FindNameToken has no case for it, so GetNodeName returns its text, e.g. WriteLine in
            // Console.WriteLine yields "Console.WriteLine".
            var memberAccess = node.Parent as MemberAccessExpressionSyntax;

            if (memberAccess != null && memberAccess.Name == node)
            {
                return GetQuickInfoName((SyntaxNode)memberAccess);
            }

            return GetNodeName(node);
        }

        /// <inheritdoc/>
        protected override bool IsSyntaxBlockNode(SyntaxNode node)
        {
            // Unlike IsBlockNode, this list includes Module, Operator, SyncLock and With blocks
            // but leaves out ElseIf, Case and Do Until blocks.
            switch (node.Kind())
            {
                case SyntaxKind.NamespaceBlock:
                case SyntaxKind.ModuleBlock:
                case SyntaxKind.ClassBlock:
                case SyntaxKind.StructureBlock:
                case SyntaxKind.InterfaceBlock:
                case SyntaxKind.EnumBlock:
                case SyntaxKind.FunctionBlock:
                case SyntaxKind.SubBlock:
                case SyntaxKind.ConstructorBlock:
                case SyntaxKind.OperatorBlock:
                case SyntaxKind.GetAccessorBlock:
                case SyntaxKind.SetAccessorBlock:
                case SyntaxKind.PropertyBlock:
                case SyntaxKind.EventBlock:
                case SyntaxKind.WhileBlock:
                case SyntaxKind.MultiLineIfBlock:
                case SyntaxKind.SyncLockBlock:
                case SyntaxKind.WithBlock:
                case SyntaxKind.TryBlock:
                case SyntaxKind.SimpleDoLoopBlock:
                case SyntaxKind.DoWhileLoopBlock:
                case SyntaxKind.DoLoopUntilBlock:
                case SyntaxKind.DoLoopWhileBlock:
                case SyntaxKind.ForBlock:
                case SyntaxKind.ForEachBlock:
                case SyntaxKind.SelectBlock:
                    return true;
            }

            return false;
        }

        /// <inheritdoc/>
        protected override ItemFocusMode CodeCompletionFocusMode(CompletionList data, int selectedIndex)
        {
            // When the completion list carries a suggestion-mode item, an item is focused only if
            // it matches; otherwise a negative index focuses nothing and any other index focuses
            // the selected item.
            if (data.SuggestionModeItem != null)
                return ItemFocusMode.OnlyIfMatched;

            if (selectedIndex < 0)
                return ItemFocusMode.None;

            return ItemFocusMode.Focused;
        }

        /// <inheritdoc/>
        protected override bool TryGetBreakpointSpan(SyntaxTree tree, int position,
            CancellationToken cancellationToken, out TextSpan breakpointSpan)
        {
            // Breakpoint spans come entirely from VBStatements.
            return VBStatements.TryGetBreakpointSpan(tree, position, cancellationToken, out breakpointSpan);
        }

        private string GetFirstLineComment(SyntaxTrivia trivia)
        {
            // Only the first line of the comment is used, with " ..." appended, then trimmed and
            // length-limited.
            var lines = trivia.ToFullString().Split(new[] { '\r', '\n' });

            if (lines.Length > 0)
            {
                return LimitCommentText(lines[0] + " ...");
            }

            return "...";
        }

        private string GetCommentSummary(SyntaxTrivia trivia)
        {
            // With summary display off the outline text is a plain ellipsis.
            if (!SyntaxConsts.DisplaySummaryForCommentOutline)
                return "...";

            var lines = trivia.ToFullString().Split(new[] { '\r', '\n' });

            bool linesContainsSummaryTag = false;

            // Returns the first non-blank line after the line that holds <summary>, re-prefixed as
            // a summary line. When no such line exists, the result is "...".
            for (int i = 0; i < lines.Length; i++)
            {
                var line = lines[i];
                if (linesContainsSummaryTag)
                {
                    if (!string.IsNullOrWhiteSpace(line))
                    {
                        // Apostrophes are stripped after trimming so the line's own ''' prefix is
                        // not doubled behind the new one.
                        string s = $"''' <summary> {line.Trim().TrimStart('\'')}";

                        return LimitCommentText(s);
                    }
                }
                else if (line.Contains("<summary>"))
                {
                    linesContainsSummaryTag = true;
                    continue;
                }
            }

            return "...";
        }

        private string LimitCommentText(string comment)
        {
            // Example with a limit of 10: "abcdefghijkl" becomes "abcdefghij..."; text within the
            // limit is returned trimmed.
            string result = comment.Trim();

            if (result.Length > SyntaxConsts.MaxTriviaCommentLength)
            {
                return result.Substring(0, SyntaxConsts.MaxTriviaCommentLength).Trim() + "...";
            }

            return result;
        }

        private bool IsCommentArea(SyntaxNode root, int position)
        {
            // A position inside comment, region directive or documentation trivia is a comment
            // area at once.
            var triv = root.FindTrivia(position);

            switch (triv.Kind())
            {
                case SyntaxKind.CommentTrivia:
                case SyntaxKind.RegionDirectiveTrivia:
                case SyntaxKind.EndRegionDirectiveTrivia:
                case SyntaxKind.DocumentationCommentTrivia:
                    return true;
            }

            // Otherwise the leading trivia before that trivia on the same token is replayed: a
            // comment sets the flag and an end of line clears it, so only a comment begun earlier
            // on the current line counts. Colon and line continuation trivia leave the flag as it
            // is.
            bool commentStarted = false;

            foreach (var trivial in triv.Token.LeadingTrivia.Where(t => t.SpanStart < triv.SpanStart))
            {
                switch (trivial.Kind())
                {
                    case SyntaxKind.EndOfLineTrivia:
                        commentStarted = false;
                        break;

                    case SyntaxKind.DocumentationCommentLineBreakToken:
                    case SyntaxKind.DocumentationCommentTrivia:
                    case SyntaxKind.CommentTrivia:
                    case SyntaxKind.DocumentationCommentExteriorTrivia:
                        commentStarted = true;
                        break;

                    case SyntaxKind.ColonTrivia:
                    case SyntaxKind.LineContinuationTrivia:
                        break;
                }
            }

            return commentStarted;
        }

        private bool IsStringArea(SyntaxNode root, int position)
        {
            var token = root.FindToken(position);

            // True when the token at the position is a string literal token.
            return token.IsKind(SyntaxKind.StringLiteralToken);
        }

        private bool IsXmlCommentArea(SyntaxTrivia trivia)
        {
            // Only documentation comment trivia counts; a plain single-apostrophe comment does
            // not.
            if (trivia.IsKind(SyntaxKind.DocumentationCommentTrivia))
            {
                return true;
            }

            return false;
        }

        private bool FindNameToken(SyntaxNode node, ref SyntaxToken token)
        {
            // Block kinds descend to their header statement and statements yield their first
            // identifier token; for other kinds result stays false and token keeps the value it
            // came in with.
            bool result = false;
            switch (node.Kind())
            {
                case SyntaxKind.ClassBlock:
                    var children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        if (c.IsKind(SyntaxKind.ClassStatement))
                        {
                            result = FindNameToken(c, ref token);
                            break;
                        }
                    }

                    break;

                case SyntaxKind.StructureBlock:
                    children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        if (c.IsKind(SyntaxKind.StructureStatement))
                        {
                            result = FindNameToken(c, ref token);
                            break;
                        }
                    }

                    break;

                case SyntaxKind.InterfaceBlock:
                    children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        if (c.IsKind(SyntaxKind.InterfaceStatement))
                        {
                            result = FindNameToken(c, ref token);
                            break;
                        }
                    }

                    break;

                case SyntaxKind.EnumBlock:
                    children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        if (c.IsKind(SyntaxKind.EnumStatement))
                        {
                            result = FindNameToken(c, ref token);
                            break;
                        }
                    }

                    break;

                case SyntaxKind.PropertyBlock:
                    children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        if (c.IsKind(SyntaxKind.PropertyStatement))
                        {
                            result = FindNameToken(c, ref token);
                            break;
                        }
                    }

                    break;

                case SyntaxKind.FunctionBlock:
                case SyntaxKind.SubBlock:
                case SyntaxKind.ConstructorBlock:
                    children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        // Unlike the other block cases this loop does not stop at the first match,
                        // so the last matching header statement decides.
                        if (c.Kind() is SyntaxKind.FunctionStatement or SyntaxKind.SubStatement or SyntaxKind.SubNewStatement)
                        {
                            result = FindNameToken(c, ref token);
                        }
                    }

                    break;

                case SyntaxKind.VariableDeclarator:
                case SyntaxKind.Parameter:
                    // Variables and parameters take their name from the first ModifiedIdentifier
                    // child, e.g. x in Dim x As Integer.
                    children = node.ChildNodes();
                    foreach (var c in children)
                    {
                        if (c.IsKind(SyntaxKind.ModifiedIdentifier))
                        {
                            result = FindNameToken(c, ref token);
                            break;
                        }
                    }

                    break;

                case SyntaxKind.ClassStatement:
                case SyntaxKind.StructureStatement:
                case SyntaxKind.InterfaceStatement:
                case SyntaxKind.EnumStatement:
                case SyntaxKind.SubStatement:
                case SyntaxKind.FunctionStatement:
                case SyntaxKind.DelegateSubStatement:
                case SyntaxKind.DelegateFunctionStatement:
                case SyntaxKind.EventStatement:
                case SyntaxKind.PropertyStatement:
                case SyntaxKind.ModifiedIdentifier:
                    // The first IdentifierToken among direct child tokens is the name; a statement
                    // without one leaves result false.
                    var tokens = node.ChildTokens();
                    foreach (var t in tokens)
                    {
                        if (t.RawKind == (int)SyntaxKind.IdentifierToken)
                        {
                            result = true;
                            token = t;
                            break;
                        }
                    }

                    break;

                case SyntaxKind.SubNewStatement:
                    // A constructor header has no identifier, so the New keyword serves as its
                    // name and GetNodeName returns "New".
                    tokens = node.ChildTokens();
                    foreach (var t in tokens)
                    {
                        if (t.RawKind == (int)SyntaxKind.NewKeyword)
                        {
                            result = true;
                            token = t;
                            break;
                        }
                    }

                    break;
            }

            return result;
        }

        private SyntaxNode GetIncompleteNode(Point position)
        {
            // Returns the nearest node, the one at the position included, whose subtree holds
            // diagnostics, or null when none is found up to the root.
            var node = GetNodeAt(position);

            while (node is not null)
            {
                if (node.ContainsDiagnostics)
                    return node;

                node = node.Parent;
            }

            return null;
        }

        private bool GetCode(Diagnostic diagnostic, out string code)
        {
            code = string.Empty;

            // Each listed diagnostic ID maps to the closing text appended for it; unlisted IDs
            // leave code empty and the method returns false.
            switch (diagnostic.Id)
            {
                case "BC30026":
                    code += "End Sub";
                    break;

                case "BC30027":
                    code += "End Function";
                    break;

                case "BC30081":
                    // The source text under the diagnostic is checked for "then" in any casing;
                    // when absent, the If line is finished with " Then", a blank line and End If,
                    // returned at once without the leading line breaks added below.
                    var s = diagnostic.Location.SourceTree.GetText().GetSubText(diagnostic.Location.SourceSpan).ToString();
                    if (!s.ToLower().Contains("then"))
                    {
                        code = " Then\r\n\r\nEnd If";
                        return true;
                    }
                    else
                    {
                        code += "End If";
                    }

                    break;

                case "BC30082":
                    code += "End While";
                    break;

                case "BC30083":
                    code += "Loop";
                    break;

                case "BC30084":
                    code += "Next";
                    break;

                case "BC30095":
                    code += "End Select";
                    break;

                case "BC30185":
                    code += "End Enum";
                    break;

                case "BC30195":
                case "BC30624":
                    code += "End Structure";
                    break;

                case "BC30253":
                    code += "End Interface";
                    break;

                case "BC30384":
                    code += "End Try";
                    break;

                case "BC30481":
                    code += "End Class";
                    break;

                case "BC30626":
                    code += "End Namespace";
                    break;

                case "BC30631":
                    code += "End Get";
                    break;

                case "BC30633":
                    code += "End Set";
                    break;

                case "BC36008":
                    code += "End Using";
                    break;
            }

            // Other results are placed two line breaks below the caret, e.g. End Sub becomes CRLF
            // CRLF End Sub, which leaves an empty line inside the block.
            code = code != string.Empty ? "\r\n\r\n" + code : code;
            return code != string.Empty;
        }
    }
}
