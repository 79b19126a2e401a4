/*
 * Supplies C# editor services on top of Roslyn syntax trees and semantic models: outline regions
 * for declarations, statements and comment blocks, structure guide lines, auto-closing of braces
 * and quotes, XML documentation templates, switch-case snippets and event-handler stubs.
 * CodeCompletionAsync routes each completion type to a dedicated handler and falls back to the
 * base repository when that handler returns false. The handlers hold no state between calls; each
 * one fetches a fresh tree or model through the base helpers GetModel or GetDocumentTextAndTree.
 * Editor positions arrive as a Point, with X as the column and Y as the line, and are converted to
 * absolute offsets. Many handlers read column X-1, the character just typed, clamped at 0. The
 * event-handler flow spans two steps: CompleteSpecialListMembers builds a popup item, and
 * SpecialMembers_ClosePopup sets how its text is inserted once the user accepts it.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Syntax;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// C# specialisation of RoslynRepository; the overrides below supply the C#-specific syntax
    /// kinds that the base class's shared outlining, indentation and completion logic queries.
    /// </summary>
    public class CsRepository : RoslynRepository
    {
        private readonly IRoslynSolution roslynSolution;

        /// <summary>
        /// The solution is handed both to the base constructor and to the local field;
        /// caseSensitive only reaches the base class.
        /// </summary>
        public CsRepository(ISyntaxParser owner, IRoslynSolution roslynSolution, bool caseSensitive)
            : base(owner, roslynSolution, caseSensitive)
        {
            this.roslynSolution = roslynSolution;
        }

        /// <summary>
        /// Decides whether a node gets a fold region and where that region begins: span starts as
        /// the node's span and is later trimmed so the fold opens right after a header element
        /// (identifier, keyword, parameter list), which stays visible. Declarations fold regardless
        /// of checkStatements, while statements fold only when checkStatements is true.
        /// </summary>
        public override bool IsCollapsible(
            SyntaxNode node, out string outlineText, out TextSpan span, bool checkStatements)
        {
            outlineText = "...";
            span = node.Span;
            bool result = false;
            // A zero span at offset 0 serves as the "no header element" marker; the trim at the
            // end is skipped while trivia still has that value.
            TextSpan trivia = new TextSpan(0, 0);
            if (node is ClassDeclarationSyntax)
            { // For class, also collapse identifier and baselist.
                // For a class, the fold starts after the base list when there is one, otherwise
                // after the identifier, so "class A : B" stays visible.
                BaseTypeDeclarationSyntax syntax = (BaseTypeDeclarationSyntax)node;
                trivia = syntax.Identifier.Span;
                if (syntax.BaseList != null)
                {
                    trivia = syntax.BaseList.Span;
                }

                result = true;
            }

            switch (node.Kind())
            {
                case SyntaxKind.ClassDeclaration:
                case SyntaxKind.StructDeclaration:
                case SyntaxKind.InterfaceDeclaration:
                case SyntaxKind.EnumDeclaration:
                    if (node is BaseListSyntax)
                    {
                        BaseListSyntax syntax = (BaseListSyntax)node;
                        trivia = syntax.Types.Span;
                        result = true;
                    }
                    else
                    {
                        // Type declarations fold from the end of the base list when it exists,
                        // else from the end of the name.
                        BaseTypeDeclarationSyntax syntax = (BaseTypeDeclarationSyntax)node;
                        trivia = syntax.Identifier.Span;
                        if (syntax.BaseList != null)
                        {
                            trivia = syntax.BaseList.Span;
                        }

                        result = true;
                    }

                    break;

                // Loop, lock, using, switch, try and while statements all fold right after their
                // keyword and report checkStatements as their result.
                case SyntaxKind.DoStatement:
                    DoStatementSyntax doStatement = (DoStatementSyntax)node;
                    trivia = doStatement.DoKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.ForStatement:
                    ForStatementSyntax forStatement = (ForStatementSyntax)node;
                    trivia = forStatement.ForKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.ForEachStatement:
                    ForEachStatementSyntax forEachStatement = (ForEachStatementSyntax)node;
                    trivia = forEachStatement.ForEachKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.LockStatement:
                    LockStatementSyntax lockStatement = (LockStatementSyntax)node;
                    trivia = lockStatement.LockKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.UsingStatement:
                    UsingStatementSyntax usingStatement = (UsingStatementSyntax)node;
                    trivia = usingStatement.UsingKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.SwitchStatement:
                    SwitchStatementSyntax switchStatement = (SwitchStatementSyntax)node;
                    trivia = switchStatement.SwitchKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.TryStatement:
                    TryStatementSyntax tryStatement = (TryStatementSyntax)node;
                    trivia = tryStatement.TryKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.WhileStatement:
                    WhileStatementSyntax whileStatement = (WhileStatementSyntax)node;
                    trivia = whileStatement.WhileKeyword.Span;
                    result = checkStatements;
                    break;

                // An if folds after its closing parenthesis; while that token is missing in
                // incomplete code, it folds after the if keyword instead.
                case SyntaxKind.IfStatement:
                    IfStatementSyntax ifStatement = (IfStatementSyntax)node;
                    if (!ifStatement.CloseParenToken.IsMissing)
                    {
                        trivia = ifStatement.CloseParenToken.Span;
                    }
                    else
                    {
                        trivia = ifStatement.IfKeyword.Span;
                    }

                    // With an else present, the if region is cut to end where the then-statement
                    // ends, so the else clause gets its own region; for example, an if spanning
                    // 100..180 whose then-block ends at 140 becomes 100..140.
                    if (ifStatement.Else != null && !ifStatement.Statement.IsMissing)
                    {
                        span = new TextSpan(
                            span.Start,
                            ifStatement.Statement.Span.End - span.Start);
                    }

                    result = checkStatements;
                    break;

                case SyntaxKind.ElseClause:
                    ElseClauseSyntax elseClause = (ElseClauseSyntax)node;
                    // "else if" is not folded as an else; the nested if statement produces its own
                    // region instead.
                    if (elseClause.Statement.Kind() == SyntaxKind.IfStatement)
                    {
                        return false;
                    }

                    trivia = elseClause.ElseKeyword.Span;
                    result = checkStatements;
                    break;

                case SyntaxKind.NamespaceDeclaration:
                    NamespaceDeclarationSyntax namespaceDeclaration = (NamespaceDeclarationSyntax)node;
                    trivia = namespaceDeclaration.Name.Span;
                    result = true;
                    break;

                // A base list records its types span but reports false, so it never folds on its
                // own.
                case SyntaxKind.BaseList:
                    BaseListSyntax baseListSyntax = (BaseListSyntax)node;
                    trivia = baseListSyntax.Types.Span;
                    result = false;
                    break;

                // Methods, constructors, destructors and local functions fold after the parameter
                // list, keeping the whole signature visible.
                case SyntaxKind.MethodDeclaration:
                case SyntaxKind.ConstructorDeclaration:
                case SyntaxKind.DestructorDeclaration:
                    BaseMethodDeclarationSyntax baseSyntax = (BaseMethodDeclarationSyntax)node;
                    trivia = baseSyntax.ParameterList.Span;
                    result = true;
                    break;

                case SyntaxKind.LocalFunctionStatement:
                    LocalFunctionStatementSyntax localSyntax = (LocalFunctionStatementSyntax)node;
                    trivia = localSyntax.ParameterList.Span;
                    result = true;
                    break;

                case SyntaxKind.PropertyDeclaration:
                    PropertyDeclarationSyntax propSyntax = (PropertyDeclarationSyntax)node;
                    trivia = propSyntax.Identifier.Span;
                    result = true;
                    break;

                // An indexer folds after its parameter list when one exists, otherwise after the
                // this keyword.
                case SyntaxKind.IndexerDeclaration:
                    IndexerDeclarationSyntax indexSyntax = (IndexerDeclarationSyntax)node;
                    trivia = indexSyntax.ThisKeyword.Span;
                    if (indexSyntax.ParameterList != null)
                    {
                        trivia = indexSyntax.ParameterList.Span;
                    }

                    result = true;
                    break;

                case SyntaxKind.EventDeclaration:
                    EventDeclarationSyntax eventSyntax = (EventDeclarationSyntax)node;
                    trivia = eventSyntax.Identifier.Span;
                    result = true;
                    break;

                // Accessors fold after their get, set, add or remove keyword.
                case SyntaxKind.AddAccessorDeclaration:
                case SyntaxKind.GetAccessorDeclaration:
                case SyntaxKind.RemoveAccessorDeclaration:
                case SyntaxKind.SetAccessorDeclaration:
                    if (node is ParameterListSyntax)
                    {
                        ParameterListSyntax test = (ParameterListSyntax)node;
                        trivia = test.Span;
                    }
                    else
                    {
                        AccessorDeclarationSyntax accessorSyntax = (AccessorDeclarationSyntax)node;
                        trivia = accessorSyntax.Keyword.Span;
                    }

                    result = true;
                    break;
            }

            if (result)
            {
                // Trim the span so it starts at the end of the header element and still ends where
                // the node ends. Example: node span starts at 10 with length 50 (ends 60),
                // identifier at 16 with length 4 (ends 20); the new span starts at 20 with length
                // 50 - (20 - 10) = 40, still ending at 60.
                if (trivia.Start != 0 || trivia.Length != 0)
                {
                    span = new TextSpan(
                        trivia.Start + trivia.Length,
                        span.Length - ((trivia.Start + trivia.Length) - span.Start));
                }
            }

            return result;
        }

        /// <summary>
        /// Builds one fold region covering every multi-line comment and documentation comment in
        /// the trivia list, from the earliest FullSpan start to the latest FullSpan end.
        /// Single-line comments do not fold here.
        /// </summary>
        public override bool IsCollapsible(IEnumerable<SyntaxTrivia> triviaList,
            out string outlineText, out TextSpan span)
        {
            outlineText = "...";
            bool result = false;
            span = new TextSpan(0, 0);

            // -1 marks "no comment seen yet", so the first match sets start and end directly, and
            // later matches widen them with Min and Max.
            int start = -1;
            int end = -1;

            foreach (SyntaxTrivia syntax in triviaList)
            {
                switch (syntax.Kind())
                {
                    case SyntaxKind.MultiLineCommentTrivia:
                    case SyntaxKind.SingleLineDocumentationCommentTrivia:
                    case SyntaxKind.MultiLineDocumentationCommentTrivia:
                        // outlineText is overwritten on each match, so the last matching trivia
                        // decides the text: a multi-line comment shows its first line, and a
                        // documentation comment shows its summary line.
                        outlineText = syntax.IsKind(SyntaxKind.MultiLineCommentTrivia)
                            ? GetFirstLineComment(syntax)
                            : GetCommentSummary(syntax);

                        result = true;

                        start = start == -1 ? syntax.FullSpan.Start : Math.Min(start, syntax.FullSpan.Start);
                        end = end == -1 ? syntax.FullSpan.End : Math.Max(end, syntax.FullSpan.End);
                        break;
                }
            }

            // With no matching trivia the span stays empty and false is returned.
            if (result)
            {
                span = new TextSpan(start, end - start);
            }

            return result;
        }

        /// <summary>
        /// Reports whether a node should draw a vertical structure guide, which requires both
        /// braces of its body to be present. Declaration kinds depend on
        /// ParserConsts.DeclarationGuideLines and statement kinds on
        /// ParserConsts.StatementsGuideLines. span defaults to the node span and is narrowed only
        /// for do and try.
        /// </summary>
        public override bool IsStructureGuideNode(
            SyntaxNode node, out TextSpan span)
        {
            span = node.Span;

            switch (node.Kind())
            {
                case SyntaxKind.ClassDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is ClassDeclarationSyntax cls)
                    {
                        return !cls.OpenBraceToken.IsMissing && !cls.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.StructDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is StructDeclarationSyntax sdcl)
                    {
                        return !sdcl.OpenBraceToken.IsMissing && !sdcl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;
                case SyntaxKind.InterfaceDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is InterfaceDeclarationSyntax idcl)
                    {
                        return !idcl.OpenBraceToken.IsMissing && !idcl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                // Local functions are not gated by either guide-line setting; only a present block
                // body with both braces counts, so an expression-bodied local function gets no
                // guide.
                case SyntaxKind.LocalFunctionStatement:
                    var lffs = node as LocalFunctionStatementSyntax;
                    var bls = lffs?.Body;
                    if (bls is not null && !bls.IsMissing)
                    {
                        if (!bls.OpenBraceToken.IsMissing && !bls.CloseBraceToken.IsMissing)
                        {
                            return true;
                        }
                        else
                            return false;
                    }
                    else
                        return false;

                case SyntaxKind.EnumDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is EnumDeclarationSyntax edcl)
                    {
                        return !edcl.OpenBraceToken.IsMissing && !edcl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.NamespaceDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is NamespaceDeclarationSyntax nsdcl)
                    {
                        return !nsdcl.OpenBraceToken.IsMissing && !nsdcl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                // Expression-bodied members have a null Body and so report false.
                case SyntaxKind.MethodDeclaration:
                case SyntaxKind.ConstructorDeclaration:
                case SyntaxKind.DestructorDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is BaseMethodDeclarationSyntax bm && bm.Body is not null)
                    {
                        return !bm.Body.OpenBraceToken.IsMissing && !bm.Body.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.EventDeclaration:
                case SyntaxKind.PropertyDeclaration:
                case SyntaxKind.IndexerDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    // Properties, events and indexers need an accessor list with both braces; a
                    // property with "=>" has no accessor list and gets no guide.
                    if (node is BasePropertyDeclarationSyntax pr && pr.AccessorList is not null)
                    {
                        return !pr.AccessorList.OpenBraceToken.IsMissing && !pr.AccessorList.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.AddAccessorDeclaration:
                case SyntaxKind.GetAccessorDeclaration:
                case SyntaxKind.RemoveAccessorDeclaration:
                case SyntaxKind.SetAccessorDeclaration:
                    if (!ParserConsts.DeclarationGuideLines)
                        return false;

                    if (node is AccessorDeclarationSyntax ad && ad.Body is not null)
                    {
                        return !ad.Body.OpenBraceToken.IsMissing && !ad.Body.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.DoStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    DoStatementSyntax doStatement = node as DoStatementSyntax;
                    BlockSyntax dobl = doStatement?.Statement as BlockSyntax;
                    if (dobl != null)
                    {
                        // For a do loop, the guide ends where the block's closing brace ends,
                        // leaving out the trailing "while (...);" part.
                        span = new TextSpan(
                            span.Start,
                            dobl.Span.End - span.Start);
                    }

                    if (dobl is not null)
                    {
                        return !dobl.OpenBraceToken.IsMissing && !dobl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.ForStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    var forStatement = node as ForStatementSyntax;
                    BlockSyntax forbl = forStatement?.Statement as BlockSyntax;
                    if (forbl is not null)
                    {
                        return !forbl.OpenBraceToken.IsMissing && !forbl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.ForEachStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    var forEachStatement = node as ForEachStatementSyntax;
                    BlockSyntax forEachbl = forEachStatement?.Statement as BlockSyntax;
                    if (forEachbl is not null)
                    {
                        return !forEachbl.OpenBraceToken.IsMissing && !forEachbl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.SwitchStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    SwitchStatementSyntax wt = node as SwitchStatementSyntax;
                    if (wt is not null)
                    {
                        return !wt.OpenBraceToken.IsMissing && !wt.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.TryStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    TryStatementSyntax ts = node as TryStatementSyntax;
                    if (ts is not null)
                    {
                        // For try, the guide covers only the try block; catch and finally clauses
                        // are separate nodes with their own cases below.
                        span = ts.Block.Span;
                    }

                    if (ts is not null && ts.Block is not null)
                    {
                        return !ts.Block.OpenBraceToken.IsMissing && !ts.Block.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.CatchClause:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    CatchClauseSyntax cs = node as CatchClauseSyntax;
                    if (cs is not null && cs.Block is not null)
                    {
                        return !cs.Block.OpenBraceToken.IsMissing && !cs.Block.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.FinallyClause:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    FinallyClauseSyntax fs = node as FinallyClauseSyntax;
                    if (fs is not null && fs.Block is not null)
                    {
                        return !fs.Block.OpenBraceToken.IsMissing && !fs.Block.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                case SyntaxKind.WhileStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    var whileStatement = node as WhileStatementSyntax;
                    BlockSyntax whilebl = whileStatement?.Statement as BlockSyntax;
                    if (whilebl is not null)
                    {
                        return !whilebl.OpenBraceToken.IsMissing && !whilebl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;

                // Only braced embedded statements get guides; "if (x) Foo();" has no BlockSyntax
                // and returns false.
                case SyntaxKind.IfStatement:
                    if (!ParserConsts.StatementsGuideLines)
                        return false;

                    var ifStatement = node as IfStatementSyntax;
                    BlockSyntax ifbl = ifStatement?.Statement as BlockSyntax;
                    if (ifbl is not null)
                    {
                        return !ifbl.OpenBraceToken.IsMissing && !ifbl.CloseBraceToken.IsMissing;
                    }
                    else
                        return false;
            }

            return false;
        }

        /// <summary>
        /// The documentation comment prefix. CompleteComment uses its length to replace the typed
        /// prefix and repeats it at the start of every template line.
        /// </summary>
        public override string GetXmlComment()
        {
            return "///";
        }

        /// <summary>
        /// Expands a switch snippet: when the character before the caret belongs to a local whose
        /// type is a named type and whose node sits directly in a switch statement, one "case
        /// Type.Member: break;" pair is produced for each member name. Returns true whenever that
        /// named type is found, even if code stays empty.
        /// </summary>
        public override bool ProcessSnippetBody(string text, Point position, out string code)
        {
            code = string.Empty;

            if (!GetModel(out var model, out var tree))
            {
                return false;
            }

            if (FindNodeAt(tree, new Point(Math.Max(position.X - 1, 0), position.Y),
                out var node, out var pos))
            {
                // FindDeclaration resolves the node to a symbol; only local variables qualify, so
                // fields and parameters fall through to false.
                if (FindDeclaration(model, node, true, -1) is ILocalSymbol sym)
                {
                    if (node.Parent.IsKind(SyntaxKind.SwitchStatement))
                    {
                        if (sym.Type is INamedTypeSymbol namedTypeSymbol)
                        {
                            // The type name is shortened for the scope at pos, so an in-scope
                            // using lets "Color" appear instead of a fully qualified name.
                            var enumName = namedTypeSymbol.ToMinimalDisplayString(model, pos);
                            foreach (var enumMemberName in namedTypeSymbol.MemberNames)
                            {
                                // Member names that begin with a dot or end with an underscore are
                                // left out of the generated cases.
                                if (!enumMemberName.StartsWith(".") && !enumMemberName.EndsWith("_"))
                                {
                                    // Example: a local of type Color with members Red and Green
                                    // yields "case Color.Red: \r\nbreak;\r\ncase Color.Green:
                                    // \r\nbreak;\r\ndefault:\r\nbreak;".
                                    code += $"case {enumName}.{enumMemberName}: \r\n" +
                                        $"break;\r\n";
                                }
                            }

                            // A default label is added only when at least one case was generated.
                            if (code != string.Empty)
                            {
                                code += "default:\r\nbreak;";
                            }

                            return true;
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Each special handler returns true when it has filled e; a false result falls through to
        /// the general completion of the base class.
        /// </summary>
        public override async Task CodeCompletionAsync(
            Point position, CodeCompletionArgs e, CancellationToken ct)
        {
            switch (e.CompletionType)
            {
                case CodeCompletionType.XmlComment:
                    if (CompleteComment(position, e))
                        return;
                    break;
                case CodeCompletionType.BraceAndPairSymbol:
                    if (CompleteBrace(position, e))
                        return;
                    break;
                case CodeCompletionType.SpecialMembers:
                    if (CompleteSpecialListMembers(position, e))
                        return;
                    break;
            }

            await base.CodeCompletionAsync(position, e, ct);
        }

        /// <summary>
        /// Identifiers and other non-keyword tokens count as references, and so do predefined-type
        /// keywords such as int or string; all other keywords do not.
        /// </summary>
        protected override bool IsValidReferenceToken(SyntaxToken token)
        {
            return !SyntaxFacts
                .IsKeywordKind(token.Kind())
                || SyntaxFacts.IsPredefinedType(token.Kind());
        }

        /// <summary>
        /// When node is the type name in "new T(...)", the whole creation expression is returned so
        /// the declaration lookup sees the construction rather than the type name alone.
        /// </summary>
        protected override SyntaxNode GetDeclarationNode(SyntaxNode node, int pos)
        {
            if (node.Parent is ObjectCreationExpressionSyntax expression && expression.Type == node)
            {
                return expression;
            }

            return node;
        }

        /// <summary>
        /// Auto-closes the pair for a just-typed opening brace, bracket, parenthesis, string quote
        /// or character quote. The inserted text carries SyntaxConsts.DefaultCaretAndSelectSymbol
        /// where the caret should land, followed by the closing character.
        /// </summary>
        protected virtual bool CompleteBrace(Point position, CodeCompletionArgs e)
        {
            // Accepts either a carriage return or a line feed in the token's trailing trivia as a
            // line break.
            static bool HasLineBreak(SyntaxToken token)
            {
                if (token.HasTrailingTrivia)
                {
                    var s = token.TrailingTrivia.ToString();
                    return s.Contains('\r') || s.Contains('\n');
                }

                return false;
            }

            if (!GetDocumentTextAndTree(out var document, out var text, out var tree))
            {
                return false;
            }

            // Column X-1 points at the character just typed, so FindToken returns the opening
            // token itself.
            var pos = GetPosFromPosition(text, new Point(Math.Max(position.X - 1, 0), position.Y));
            var root = tree.GetRoot();
            var token = root.FindToken(pos);
            var brace = string.Empty;
            SyntaxToken nextToken;

            // Braces that open an interpolation hole inside an interpolated string are excluded.
            if (token.IsKind(SyntaxKind.OpenBraceToken) && !token.Parent.IsKind(SyntaxKind.Interpolation))
            {
                nextToken = token.GetNextToken();
                // No closer is added when the matching close already follows on the same line; a
                // line break after the opener still triggers insertion, since the existing close
                // then belongs to an outer pair.
                if (!nextToken.IsKind(SyntaxKind.CloseBraceToken) || HasLineBreak(token))
                {
                    // For a brace the text is a space, the caret marker and "}", so typing "{"
                    // leaves "{ | }" with the caret between the spaces.
                    brace = $"{' '}{SyntaxConsts.DefaultCaretAndSelectSymbol}{'}'}";
                }
            }
            else if (token.IsKind(SyntaxKind.OpenBracketToken))
            {
                nextToken = token.GetNextToken();
                if (!nextToken.IsKind(SyntaxKind.CloseBracketToken) || HasLineBreak(token))
                {
                    brace = $"{SyntaxConsts.DefaultCaretAndSelectSymbol}{']'}";
                }
            }
            else if (token.IsKind(SyntaxKind.OpenParenToken))
            {
                nextToken = token.GetNextToken();
                if (!nextToken.IsKind(SyntaxKind.CloseParenToken) || HasLineBreak(token))
                {
                    brace = $"{SyntaxConsts.DefaultCaretAndSelectSymbol}{')'}";
                }
            }
            else if (token.IsKind(SyntaxKind.StringLiteralToken))
            {
                // For strings the caret must be at the opening quote; in a verbatim literal the
                // quote follows the '@', hence SpanStart + 1.
                if (pos <= token.SpanStart
                    || (token.IsVerbatimStringLiteral() && pos == token.SpanStart + 1))
                {
                    brace = $"{SyntaxConsts.DefaultCaretAndSelectSymbol}{'\"'}";
                }
            }
            else if (token.IsKind(SyntaxKind.CharacterLiteralToken) && pos <= token.SpanStart)
            {
                brace = $"{SyntaxConsts.DefaultCaretAndSelectSymbol}{'\''}";
            }

            if (!string.IsNullOrEmpty(brace))
            {
                // Start and end are the same position, so the brace is inserted and nothing is
                // replaced.
                e.EndPosition = position;
                e.StartPosition = position;
                e.Provider = new BraceInfo
                {
                    Brace = brace,
                };
                e.SelIndex = 0;
                e.Interval = 0;
                e.NeedShow = true;
                // Only an opening curly brace asks for smart indentation of the new pair.
                e.NeedSmartIndent = e.KeyChar == '{';
                return true;
            }

            return false;
        }

        /// <summary>
        /// Offers an XML documentation template when the caret is at the start of a
        /// documentation-comment trivia that precedes a member declaration. Returns true for any
        /// such position even if no template was built, which keeps the base completion from
        /// running.
        /// </summary>
        protected virtual bool CompleteComment(Point position, CodeCompletionArgs e)
        {
            if (!GetDocumentTextAndTree(out var document, out var text, out var tree))
            {
                return false;
            }

            // Unlike the brace and event handlers, this uses the caret position itself, without
            // the X-1 shift.
            var pos = GetPosFromPosition(text, position);
            var root = tree.GetRoot();
            var comment = GetXmlComment();
            var trivia = root.FindTrivia(pos);
            if (comment != string.Empty && (pos >= 0 && pos == trivia.SpanStart) && IsXmlCommentArea(trivia))
            {
                // The token found is the first token after the comment; only when its direct
                // parent is a member declaration, which holds for a modifier or declaration
                // keyword, is a template produced.
                var token = root.FindToken(pos);
                if (token.Parent is MemberDeclarationSyntax node)
                {
                    var triviaText = GetCommentTemplateForNode(node, comment);
                    if (triviaText != string.Empty)
                    {
                        e.EndPosition = position;
                        // The start moves back by the prefix length so the typed "///" is replaced
                        // by the template, clamped at column 0.
                        e.StartPosition = new Point(Math.Max(0, position.X - comment.Length), position.Y);
                        e.Provider = new CommentInfo
                        {
                            Text = triviaText,
                        };
                        e.SelIndex = 0;
                    }
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// True when the token before the caret sits directly in a "+=" assignment, which is the
        /// trigger for offering an event-handler name.
        /// </summary>
        protected virtual bool IsEventAssignment(Point position)
        {
            if (FindTokenAt(
                Tree, new Point(Math.Max(position.X - 1, 0), position.Y),
                out var token, out var _))
            {
                return token.Parent is AssignmentExpressionSyntax syntax
                && syntax.Kind() == SyntaxKind.AddAssignmentExpression;
            }

            return false;
        }

        /// <summary>
        /// Offers one completion item for "x.Event +=": a handler name formed from the containing
        /// type and event name, plus a method stub inserted after the enclosing member. Only events
        /// inside a class, struct or interface qualify.
        /// </summary>
        protected virtual bool CompleteSpecialListMembers(Point position, CodeCompletionArgs e)
        {
            if (!IsEventAssignment(position))
            {
                return false;
            }

            if (!GetModel(out var model, out var tree))
            {
                return false;
            }

            if (FindTokenAt(
                tree, new Point(Math.Max(position.X - 1, 0), position.Y),
                out var token, out _))
            {
                if (token.Parent is AssignmentExpressionSyntax expression
                    && expression.Kind() == SyntaxKind.AddAssignmentExpression)
                {
                    // The left side of "+=" must resolve to an event symbol, otherwise nothing is
                    // offered.
                    var node = expression.Left;
                    var symbol = FindDeclaration(model, node, true, -1);
                    var decl = FindContainingDeclaration(node) as TypeDeclarationSyntax;

                    if (symbol is IEventSymbol && decl is not null)
                    {
                        var list = new RoslynListMembers();
                        var item = new RoslynSpecialListMember(null);
                        var symbolName = symbol.Name;
                        var symbolPos = node.Span.End;
                        bool isStatic = false;

                        // Example: event Click in type Form1 gives "Form1_Click", before any
                        // numeric suffix is added to make it unique.
                        symbolName = $"{decl.Identifier.Text}_{symbolName}";

                        item.Description = Veldevik.Common.StringConsts.PressTabToInsertDelegate;

                        // On success symbolName may carry a numeric suffix, isStatic mirrors the
                        // enclosing member, and symbolPos moves to the end of the member that
                        // holds the assignment.
                        if (FindUniqueSymbolNameAndPos(
                            model,
                            node,
                            ref symbolName,
                            ref isStatic,
                            ref symbolPos))
                        {
                            item.InsertText = GetMethodTemplateForEvent(
                                model, symbol, symbolName, symbolPos, isStatic);
                            var txt = node.SyntaxTree.GetText();
                            var pos = GetPositionFromPos(txt, symbolPos);
                            // The stub goes at column 0 of the line below the end of that member.
                            pos.X = 0;
                            pos.Y += 1;
                            item.InsertPosition = pos;
                            // The close handler is attached only when a stub was built, so
                            // accepting an item without a stub inserts just its name.
                            list.ClosePopup += SpecialMembers_ClosePopup;
                        }

                        // The item text ends with ';' so accepting it completes the statement, for
                        // example "btn.Click += Form1_Click;".
                        item.Name = symbolName + ';';

                        list.Add(item);

                        list.SelIndex = 0;
                        list.UseHtmlFormatting = false;

                        e.Provider = list;
                        e.ToolTip = true;
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Walks from node up to the nearest class, struct or interface. isStatic is taken from the
        /// enclosing member, symbolName gets a numeric suffix until no type member has that name,
        /// and position becomes the end of the type's direct child that contains node. Returns
        /// false, leaving all ref values unchanged, when no such type encloses node.
        /// </summary>
        protected bool FindUniqueSymbolNameAndPos(
            SemanticModel model,
            SyntaxNode node,
            ref string symbolName,
            ref bool isStatic,
            ref int position)
        {
            var initSymbolName = symbolName;
            var span = node.Span;

            SyntaxNode methodNode = null;
            SyntaxNode typeNode = null;

            while (node is not null)
            {
                if (node.IsKind(SyntaxKind.ClassDeclaration) ||
                    node.IsKind(SyntaxKind.StructDeclaration) ||
                    node.IsKind(SyntaxKind.InterfaceDeclaration))
                {
                    typeNode = node;
                    break;
                }

                switch (node.Kind())
                {
                    case SyntaxKind.MethodDeclaration:
                    case SyntaxKind.ConstructorDeclaration:
                    case SyntaxKind.DestructorDeclaration:
                    case SyntaxKind.PropertyDeclaration:
                    case SyntaxKind.IndexerDeclaration:
                        // methodNode is overwritten on each match while climbing, so it ends up as
                        // the outermost method-like member below the type.
                        methodNode = node;
                        break;
                }

                // span is updated before moving up, and the loop breaks at the type before
                // updating it, so span ends as the span of the type's direct child.
                span = node.Span;
                node = node.Parent;
            }

            if (node is null)
            {
                return false;
            }

            if (methodNode is not null)
            {
                var symbol = FindDeclaration(model, methodNode, true, -1);
                if (symbol is not null)
                {
                    // isStatic stays at the caller's value when there is no enclosing method-like
                    // member or it has no symbol.
                    isStatic = symbol.IsStatic;
                }
            }

            if (FindDeclaration(model, typeNode, true, -1) is ITypeSymbol typeSymbol)
            {
                var rr = 1;

                // Suffixes restart from the original name: "Form1_Click" becomes "Form1_Click1",
                // then "Form1_Click2", until GetMembers finds nothing.
                while (typeSymbol.GetMembers(symbolName).Any())
                {
                    symbolName = initSymbolName + rr.ToString();
                    rr++;
                }
            }

            position = span.End;

            return true;
        }

        /// <summary>
        /// Returns the node itself or its nearest ancestor that is a class, struct or interface
        /// declaration, or null if there is none; records and enums are not matched.
        /// </summary>
        protected SyntaxNode FindContainingDeclaration(SyntaxNode node)
        {
            while (node is not null)
            {
                if (node.IsKind(SyntaxKind.ClassDeclaration) ||
                    node.IsKind(SyntaxKind.StructDeclaration) ||
                    node.IsKind(SyntaxKind.InterfaceDeclaration))
                {
                    return node;
                }

                node = node.Parent;
            }

            return null;
        }

        /// <summary>
        /// The ref parameter is not reassigned here; the listed kinds are the nodes treated as
        /// declaring a name.
        /// </summary>
        protected override bool IsDeclarationNode(ref SyntaxNode node)
        {
            switch (node.Kind())
            {
                case SyntaxKind.VariableDeclarator:
                case SyntaxKind.NamespaceDeclaration:
                case SyntaxKind.ClassDeclaration:
                case SyntaxKind.StructDeclaration:
                case SyntaxKind.InterfaceDeclaration:
                case SyntaxKind.EnumDeclaration:
                case SyntaxKind.DelegateDeclaration:
                case SyntaxKind.EnumMemberDeclaration:
                case SyntaxKind.MethodDeclaration:
                case SyntaxKind.ConstructorDeclaration:
                case SyntaxKind.DestructorDeclaration:
                case SyntaxKind.PropertyDeclaration:
                case SyntaxKind.EventDeclaration:
                case SyntaxKind.IndexerDeclaration:
                case SyntaxKind.Parameter:
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Kinds the base class treats as block-forming nodes; lock, using and catch are not
        /// included.
        /// </summary>
        protected override bool IsSyntaxBlockNode(SyntaxNode node)
        {
            switch (node.Kind())
            {
                case SyntaxKind.ClassDeclaration:
                case SyntaxKind.InterfaceDeclaration:
                case SyntaxKind.StructDeclaration:
                case SyntaxKind.EnumDeclaration:
                case SyntaxKind.NamespaceDeclaration:
                case SyntaxKind.MethodDeclaration:
                case SyntaxKind.ConstructorDeclaration:
                case SyntaxKind.IndexerDeclaration:
                case SyntaxKind.PropertyDeclaration:
                case SyntaxKind.EventDeclaration:
                case SyntaxKind.GetAccessorDeclaration:
                case SyntaxKind.SetAccessorDeclaration:
                case SyntaxKind.AddAccessorDeclaration:
                case SyntaxKind.RemoveAccessorDeclaration:
                case SyntaxKind.DestructorDeclaration:
                case SyntaxKind.ForStatement:
                case SyntaxKind.ForEachStatement:
                case SyntaxKind.DoStatement:
                case SyntaxKind.WhileStatement:
                case SyntaxKind.IfStatement:
                case SyntaxKind.TryStatement:
                case SyntaxKind.SwitchStatement:
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Namespaces recurse on their Name node; a simple name takes the identifier case, while a
        /// qualified name such as A.B reaches the default case and returns its trimmed text "A.B".
        /// </summary>
        protected override string GetNodeName(SyntaxNode node)
        {
            var kind = node.Kind();
            switch (kind)
            {
                case SyntaxKind.NamespaceDeclaration:
                    return GetNodeName(((NamespaceDeclarationSyntax)node).Name);
                case SyntaxKind.IdentifierName:
                case SyntaxKind.VariableDeclarator:
                case SyntaxKind.ClassDeclaration:
                case SyntaxKind.StructDeclaration:
                case SyntaxKind.InterfaceDeclaration:
                case SyntaxKind.EnumDeclaration:
                case SyntaxKind.DelegateDeclaration:
                case SyntaxKind.MethodDeclaration:
                case SyntaxKind.PropertyDeclaration:
                case SyntaxKind.Parameter:
                    // Returns the text of the first child token whose raw kind equals the constant
                    // compared here; when none matches, control falls through to the base
                    // implementation.
                    foreach (SyntaxToken token in node.ChildTokens())
                    {
                        if (token.RawKind == 8508)
                        {
                            return token.Text;
                        }
                    }

                    break;

                // Every other kind is named by its full source text with surrounding whitespace
                // trimmed.
                default:
                    return node.ToString().Trim();
            }

            return base.GetNodeName(node);
        }

        /// <summary>
        /// Completion is suppressed inside comments, region directives and plain string literals.
        /// </summary>
        protected override bool CanProvideCodeCompletion(SyntaxNode root, int position)
        {
            return !IsCommentArea(root, position) && !IsStringArea(root, position);
        }

        /// <summary>
        /// Builds a documentation template: a summary block with SyntaxConsts.DefaultCaretSymbol
        /// marking where the caret lands, one param line per parameter of a method-like member, and
        /// a returns line for non-void methods. Every line starts with the comment prefix followed
        /// by a space.
        /// </summary>
        protected virtual string GetCommentTemplateForNode(CSharpSyntaxNode node, string comment)
        {
            var sb = new StringBuilder();

            sb.Append(comment + " " + string.Format(ParserConsts.XmlTag, "summary"));

            sb.Append("\r\n");
            sb.Append(comment + $" {SyntaxConsts.DefaultCaretSymbol}");
            sb.Append("\r\n");
            sb.Append(comment + " " + string.Format(ParserConsts.XmlEndTag, "summary".ToLower()));


            // Constructors and destructors get param lines but no returns line, because only
            // MethodDeclarationSyntax is checked for a return type.
            if (node is BaseMethodDeclarationSyntax mds)
            {
                var prms = mds.ParameterList;
                if (prms != null)
                {
                    SeparatedSyntaxList<ParameterSyntax> parameters = prms.Parameters;

                    foreach (ParameterSyntax p in parameters)
                    {
                        sb.Append("\r\n");
                        sb.Append(comment + " " + string.Format(ParserConsts.XmlComplexTag, "param", "name", p.Identifier));
                    }
                }

                if (node is MethodDeclarationSyntax method)
                {
                    var ts = method.ReturnType;
                    if (ts is not null && !IsVoidType(ts))
                    {
                        sb.Append("\r\n");
                        // The returns open and close tags sit on one line with nothing between
                        // them.
                        sb.Append(comment + " " + string.Format(ParserConsts.XmlTag, "returns"));
                        sb.Append(string.Format(ParserConsts.XmlEndTag, "returns"));
                    }
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Generates a private handler stub whose signature copies the event's delegate Invoke
        /// method. Type names are minimised for the insertion point, and static is added when the
        /// handler is wired from a static member.
        /// </summary>
        protected virtual string GetMethodTemplateForEvent(
            SemanticModel model,
            ISymbol symbol,
            string symbolName,
            int symbolPos,
            bool isStatic)
        {
            var eventSymbol = symbol as IEventSymbol;
            var method = eventSymbol?.AddMethod;
            if (method is not null)
            {
                var sb = new StringBuilder();

                sb.AppendLine();

                // The add accessor's first parameter has the event's delegate type; its Invoke
                // method supplies the return type and parameters.
                var methodType = method.Parameters.FirstOrDefault().Type;
                var parameters = (methodType as INamedTypeSymbol)?.DelegateInvokeMethod;
                // If that type is not a delegate, the add accessor itself serves as the signature.
                parameters = parameters ?? method;

                // Example: for an EventHandler event this yields a leading newline, then "private
                // void Form1_Click(object sender, EventArgs e)", then "{" and "}" each on its own
                // line.
                sb.Append("private " + (isStatic ? "static " : string.Empty) +
                    parameters.ReturnType.ToMinimalDisplayString(model, symbolPos) + ' ');
                sb.Append(symbolName);
                sb.Append('(');
                for (int i = 0; i < parameters.Parameters.Length; i++)
                {
                    if (i != 0)
                    {
                        sb.Append(", ");
                    }

                    var prm = parameters.Parameters[i];
                    sb.Append(prm.Type.ToMinimalDisplayString(model, symbolPos) + ' ' + prm.Name);
                }

                sb.Append(')');
                sb.AppendLine();
                sb.Append('{');
                sb.AppendLine();
                sb.Append('}');
                sb.AppendLine();
                return sb.ToString();
            }

            return string.Empty;
        }

        protected override bool IsBlockSyntax(SyntaxNode node)
        {
            return node is BlockSyntax;
        }

        /// <summary>
        /// Reports whether pressing Enter after a block header, such as ")", else, try, catch,
        /// finally, checked, unchecked, fixed or a case colon, should indent the next line because
        /// no opening brace follows. pos must lie in the token's trailing trivia, and that trivia
        /// must contain a CRLF line break.
        /// </summary>
        protected override bool IsIndentToken(SyntaxToken token, int pos)
        {
            if (token.IsKind(SyntaxKind.CloseParenToken) ||
                token.IsKind(SyntaxKind.ElseKeyword) ||
                token.IsKind(SyntaxKind.TryKeyword) ||
                token.IsKind(SyntaxKind.CatchKeyword) ||
                token.IsKind(SyntaxKind.FinallyKeyword) ||
                token.IsKind(SyntaxKind.CheckedKeyword) ||
                token.IsKind(SyntaxKind.UncheckedKeyword) ||
                token.IsKind(SyntaxKind.FixedKeyword) ||
                token.IsKind(SyntaxKind.ColonToken))
            {
                var trailingTrivia = token.TrailingTrivia;

                // Only "\r\n" counts here, unlike HasLineBreak above, which accepts either
                // character on its own.
                if (!trailingTrivia.ToString().Contains("\r\n"))
                {
                    return false;
                }

                // pos must be after the start of the trailing trivia and no further than its end,
                // i.e. on the new line.
                if (trailingTrivia.Span.Start < pos && trailingTrivia.Span.End >= pos)
                {
                    var node = token.Parent;

                    // A close parenthesis indents when the statement it ends has no braced body;
                    // "if (x)" followed by Enter with nothing after returns true.
                    if (token.IsKind(SyntaxKind.CloseParenToken))
                    {
                        BlockSyntax block;
                        switch (node.Kind())
                        {
                            case SyntaxKind.IfStatement:
                                block = (node as IfStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            case SyntaxKind.ForStatement:
                                block = (node as ForStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            case SyntaxKind.ForEachStatement:
                                block = (node as ForEachStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            case SyntaxKind.WhileStatement:
                                block = (node as WhileStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            case SyntaxKind.DoStatement:
                                block = (node as DoStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            // A switch indents after its parenthesis only while its own opening
                            // brace is missing.
                            case SyntaxKind.SwitchStatement:
                                var sw = node as SwitchStatementSyntax;
                                return sw is not null && sw.OpenBraceToken.IsMissing;

                            // The catch declaration's close parenthesis is checked against the
                            // block of the enclosing catch clause.
                            case SyntaxKind.CatchDeclaration:
                                block = ((node as CatchDeclarationSyntax)?.Parent as CatchClauseSyntax)?.Block;
                                return block is null || block.OpenBraceToken.IsMissing;

                            case SyntaxKind.LockStatement:
                                block = (node as LockStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            case SyntaxKind.FixedStatement:
                                block = (node as FixedStatementSyntax)?.Statement as BlockSyntax;
                                return block is null || block.OpenBraceToken.IsMissing;

                            default:
                                return false;
                        }
                    }

                    if (token.IsKind(SyntaxKind.ElseKeyword) && node.IsKind(SyntaxKind.ElseClause))
                    {
                        var blk = (node as ElseClauseSyntax)?.Statement as BlockSyntax;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    if (token.IsKind(SyntaxKind.TryKeyword) && node.IsKind(SyntaxKind.TryStatement))
                    {
                        var blk = (node as TryStatementSyntax)?.Block;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    if (token.IsKind(SyntaxKind.CatchKeyword) && node.IsKind(SyntaxKind.CatchClause))
                    {
                        var blk = (node as CatchClauseSyntax)?.Block;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    if (token.IsKind(SyntaxKind.FinallyKeyword) && node.IsKind(SyntaxKind.FinallyClause))
                    {
                        var blk = (node as FinallyClauseSyntax)?.Block;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    if (token.IsKind(SyntaxKind.CheckedKeyword) && node.IsKind(SyntaxKind.CheckedStatement))
                    {
                        var blk = (node as CheckedStatementSyntax)?.Block;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    if (token.IsKind(SyntaxKind.UncheckedKeyword) && node.IsKind(SyntaxKind.UncheckedStatement))
                    {
                        var blk = (node as CheckedStatementSyntax)?.Block;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    if (token.IsKind(SyntaxKind.FixedKeyword) && node.IsKind(SyntaxKind.FixedStatement))
                    {
                        var blk = (node as FixedStatementSyntax)?.Statement as BlockSyntax;
                        return blk is null || blk.OpenBraceToken.IsMissing;
                    }

                    // Case and default labels indent the following line whenever their colon is
                    // present.
                    if (token.IsKind(SyntaxKind.ColonToken) && node.IsKind(SyntaxKind.CaseSwitchLabel))
                    {
                        var csl = node as CaseSwitchLabelSyntax;
                        if (csl is not null)
                        {
                            return !csl.ColonToken.IsMissing;
                        }
                        else
                            return false;
                    }

                    if (token.IsKind(SyntaxKind.ColonToken) && node.IsKind(SyntaxKind.DefaultSwitchLabel))
                    {
                        var csl = node as DefaultSwitchLabelSyntax;
                        if (csl is not null)
                        {
                            return !csl.ColonToken.IsMissing;
                        }
                        else
                            return false;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Reports whether node opens a brace block usable for indentation; blocks, classes,
        /// interfaces, namespaces and accessor-bearing properties and events qualify when their
        /// opening brace exists.
        /// </summary>
        protected override bool IsBlockNode(SyntaxNode node, int pos)
        {
            if (node is BlockSyntax blk)
                return !blk.OpenBraceToken.IsMissing;

            if (node is ClassDeclarationSyntax cls)
                return !cls.OpenBraceToken.IsMissing;

            if (node is InterfaceDeclarationSyntax intf)
                return !intf.OpenBraceToken.IsMissing;

            if (node is NamespaceDeclarationSyntax ns)
                return !ns.OpenBraceToken.IsMissing;

            if (node is PropertyDeclarationSyntax pr)
            {
                var p = node as PropertyDeclarationSyntax;
                if (p.AccessorList is null)
                    return false;
                return !p.AccessorList.OpenBraceToken.IsMissing;
            }

            if (node is EventDeclarationSyntax ev)
            {
                var p = node as EventDeclarationSyntax;
                if (p.AccessorList is null)
                    return false;
                return !p.AccessorList.OpenBraceToken.IsMissing;
            }

            // A switch counts only once pos is at or past its opening brace, so the header line
            // itself is not treated as inside the block.
            if (node is SwitchStatementSyntax sw)
            {
                var t = sw.OpenBraceToken;
                return !t.IsMissing && t.SpanStart <= pos;
            }

            return false;
        }

        protected override bool TryGetBreakpointSpan(
            SyntaxTree tree,
            int position,
            CancellationToken cancellationToken,
            out TextSpan breakpointSpan)
        {
            // Breakpoint span lookup is delegated to CsStatements.
            return CsStatements.TryGetBreakpointSpan(tree, position, cancellationToken, out breakpointSpan);
        }

        protected override bool IsCloseToken(SyntaxToken token, int pos)
        {
            // Matches only a "}" that begins exactly at pos.
            return token.Span.Start == pos && token.ValueText == "}";
        }

        /// <summary>
        /// For the right-hand name in "a.b", the name of the whole member access is used; the
        /// recursion climbs chains, so "c" in "a.b.c" yields "a.b.c" through GetNodeName's default
        /// case.
        /// </summary>
        protected override string GetQuickInfoName(SyntaxNode node)
        {
            if (node.Parent is MemberAccessExpressionSyntax expression && expression.Name == node)
            {
                return GetQuickInfoName(expression);
            }

            return GetNodeName(node);
        }

        /// <summary>
        /// Trims the comment and cuts it to SyntaxConsts.MaxTriviaCommentLength characters, then
        /// appends "..."; with a limit of 5, "abcdefgh" becomes "abcde...".
        /// </summary>
        private string LimitCommentText(string comment)
        {
            string result = comment.Trim();
            if (result.Length > SyntaxConsts.MaxTriviaCommentLength)
            {
                return result.Substring(0, SyntaxConsts.MaxTriviaCommentLength).Trim() + "...";
            }

            return result;
        }

        private string GetFirstLineComment(SyntaxTrivia trivia)
        {
            // Splitting on both '\r' and '\n' separately yields empty entries for CRLF, but only
            // the first entry is used here.
            string[] items = trivia.ToFullString().Split(new[] { '\r', '\n' });
            if (items.Length > 0)
            {
                return LimitCommentText(items[0] + " ...");
            }

            return "...";
        }

        /// <summary>
        /// Outline text for a documentation comment: the first non-blank line after the line
        /// containing "&lt;summary&gt;", with its leading slashes stripped and "/// &lt;summary&gt;
        /// " prepended. Returns "..." when the setting is off or no such line exists.
        /// </summary>
        private string GetCommentSummary(SyntaxTrivia trivia)
        {
            if (!SyntaxConsts.DisplaySummaryForCommentOutline)
            {
                return "...";
            }

            string[] items = trivia.ToFullString().Split(new[] { '\r', '\n' });

            bool found = false;

            for (int i = 0; i < items.Length; i++)
            {
                string str = items[i];
                if (found)
                {
                    // Text on the same line as "<summary>" is not used; if the next non-blank line
                    // is the closing tag, that line is what gets returned.
                    if (!string.IsNullOrWhiteSpace(str))
                    {
                        // Trim then TrimStart('/') removes the "///" but keeps the space after it,
                        // so "/// Loads data." becomes "/// <summary>  Loads data." before the
                        // length limit.
                        var res = $"/// <summary> {str.Trim().TrimStart('/')}";
                        return LimitCommentText(res);
                    }
                }
                else
                {
                    if (str.Contains("<summary>"))
                    {
                        found = true;
                    }
                }
            }

            return "...";
        }

        /// <summary>
        /// True when position is inside a comment or a region directive, or on the same line after
        /// a single-line or documentation comment in the leading trivia of the same token.
        /// </summary>
        private bool IsCommentArea(SyntaxNode root, int position)
        {
            var trivia = root.FindTrivia(position);
            switch (trivia.Kind())
            {
                case SyntaxKind.SingleLineCommentTrivia:
                case SyntaxKind.MultiLineCommentTrivia:
                case SyntaxKind.MultiLineDocumentationCommentTrivia:
                case SyntaxKind.SingleLineDocumentationCommentTrivia:
                case SyntaxKind.RegionDirectiveTrivia:
                    return true;
            }

            bool result = false;
            // Scans the earlier leading trivia in order: a comment sets the flag and an
            // end-of-line clears it, so only a comment on the current line counts.
            foreach (SyntaxTrivia syntaxTrivia in trivia.Token.LeadingTrivia
                .Where(t => t.SpanStart < trivia.SpanStart))
            {
                switch (syntaxTrivia.Kind())
                {
                    case SyntaxKind.EndOfLineTrivia:
                        result = false;
                        break;
                    case SyntaxKind.SingleLineCommentTrivia:
                    case SyntaxKind.DocumentationCommentExteriorTrivia:
                        result = true;
                        break;

                    default:
                        continue;
                }
            }

            return result;
        }

        private void SpecialMembers_ClosePopup(object sender, ClosingEventArgs e)
        {
            // Nothing is changed unless the popup closed with acceptance and a selected item.
            if (e.Accepted == false || e.Provider == null || e.Provider.SelectedItem == null)
            {
                return;
            }

            RoslynSpecialListMember member = e.Provider.SelectedItem as RoslynSpecialListMember;
            // The stub text is inserted along with the item name only when the item carries one;
            // formatting is then applied to the inserted text.
            e.UseTextAndInsertText = !string.IsNullOrEmpty(member.InsertText);
            e.InsertPosition = member.InsertPosition;
            e.NeedSmartFormat = true;
        }

        /// <summary>
        /// Only regular and verbatim string literal tokens count; character literals and
        /// interpolated string parts do not.
        /// </summary>
        private bool IsStringArea(SyntaxNode root, int position)
        {
            var token = root.FindToken(position);
            return token.IsKind(SyntaxKind.StringLiteralToken);
        }

        private bool IsXmlCommentArea(SyntaxTrivia trivia)
        {
            if (trivia.IsKind(SyntaxKind.MultiLineDocumentationCommentTrivia) ||
                trivia.IsKind(SyntaxKind.SingleLineDocumentationCommentTrivia))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// True when the type syntax has a void keyword among its direct child tokens, as in a
        /// plain "void" return type.
        /// </summary>
        private bool IsVoidType(TypeSyntax syntax)
        {
            foreach (SyntaxToken item in syntax.ChildTokens())
            {
                if (item.IsKind(SyntaxKind.VoidKeyword))
                {
                    return true;
                }
            }

            return false;
        }
    }
}
