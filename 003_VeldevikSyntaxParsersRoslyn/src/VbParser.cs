/*
 * Visual Basic flavour of the Roslyn parser. It maps typed characters to completion kinds and
 * resets its options and character sets to VB defaults, comparing against those same defaults so
 * that only changed values are serialized. It also builds a VbRepository bound to the same
 * solution and project name. Its two tree walks feed the editor: ProcessDividers collects divider
 * lines from syntax nodes, and OutlineRegions pairs region directives into nested outline ranges.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.Text;
using VisualBasic = Microsoft.CodeAnalysis.VisualBasic;
using Veldevik.Parse;
using Veldevik.Common;
using Veldevik.Syntax.Parsers.Roslyn.CodeCompletion;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>Represents Visual Basic parser.</summary>
    [ToolboxItem(true)]
    [ToolboxBitmap(typeof(RoslynParser), "Images.VbParser.Icon.bmp")]
    [DesignerCategory("Code")]
    public class VbParser : RoslynParser
    {
        /// <summary>
        /// Initializes a new instance of
        /// the <see cref="VbParser" /> class.
        /// </summary>
        public VbParser()
            : this(VbSolution.DefaultSolution)
        {
        }

        /// <summary>
        /// Initializes a new instance of
        /// the <see cref="VbParser" /> class.
        /// </summary>
        public VbParser(IRoslynSolution roslynSolution)
            : base(roslynSolution)
        {
            // Keeps the solution that CreateRepository later passes to every new VbRepository.
            RoslynSolution = roslynSolution;
        }

        /// <summary>
        /// Gets <see cref="CodeCompletionType" /> that corresponds to the char passed.
        /// </summary>
        /// <param name="ch">Char for which to find
        /// the corresponding <see cref="CodeCompletionType" />.</param>
        public override CodeCompletionType GetCompletionType(char ch)
        {
            // Space, '=' and '<' show common code; '>' shows only public members; ',' shows the
            // parameter list; and the apostrophe, which starts a VB comment, asks for
            // documentation.
            switch (ch)
            {
                case ' ':
                case '=':
                    return CodeCompletionType.ShowCommonCode;
                case ',':
                    return CodeCompletionType.ShowListOfParameters;
                case '<':
                    return CodeCompletionType.ShowCommonCode;
                case '>':
                    return CodeCompletionType.ShowMembersPublicOnly;
                case '\'':
                    return CodeCompletionType.Documentation;
                case '\"':
                    // With AutoExtendStrings set, typing a quote offers common strings; with it
                    // clear, the quote triggers nothing.
                    if ((Options & VBSyntaxOptions.AutoExtendStrings) != 0)
                        return CodeCompletionType.ShowCommonStrings;
                    else
                        return CodeCompletionType.None;
                case '(':
                    // The same AutoExtendStrings flag also decides parentheses: set gives
                    // ExtendParentheses, clear falls back to the parameter list.
                    if ((Options & VBSyntaxOptions.AutoExtendStrings) != 0)
                        return CodeCompletionType.ExtendParentheses;
                    else
                        return CodeCompletionType.ShowListOfParameters;
                default:
                    // Any character not listed above takes the base parser's mapping.
                    return base.GetCompletionType(ch);
            }
        }

        /// <inheritdoc/>
        public override void ResetOptions()
        {
            // ShouldSerializeOptions compares against this same constant, so right after a reset
            // it returns false.
            Options = ParserConsts.DefaultVbSyntaxOptions;
        }

        /// <inheritdoc/>
        public override ICodeCompletionRepository CreateRepository()
        {
            var result = new VbRepository(this, RoslynSolution, false);
            // Copies the parser's current ProjectName onto the repository it creates.
            result.ProjectName = ProjectName;
            return result;
        }

        /// <summary>
        /// Resets smart format chars to default.
        /// </summary>
        public override void ResetSmartFormatChars()
        {
            SmartFormatChars = ParserConsts.DefaultVbSmartFormatChars.ToCharArray();
        }

        /// <summary>
        /// Resets code completion chars to default.
        /// </summary>
        public override void ResetCodeCompletionChars()
        {
            CodeCompletionChars = ParserConsts.DefaultVbExtendedCodeCompletionChars.ToCharArray();
        }

        /// <summary>
        /// Resets auto indent chars to default.
        /// </summary>
        public override void ResetAutoIndentChars()
        {
            AutoIndentChars = ParserConsts.DefaultVbAutoIndentChars.ToCharArray();
        }

        /// <summary>
        /// Gets if smart format chars must be serialized.
        /// </summary>
        public override bool ShouldSerializeSmartFormatChars()
        {
            // Arrays compare by reference, so the chars are turned into a string first; after
            // ResetSmartFormatChars this returns false, and any edit to the set makes it true.
            return (new string(SmartFormatChars) != ParserConsts.DefaultVbSmartFormatChars);
        }

        /// <summary>
        /// Gets if completion chars must be serialized.
        /// </summary>
        public override bool ShouldSerializeCodeCompletionChars()
        {
            return (new string(CodeCompletionChars) != ParserConsts.DefaultVbExtendedCodeCompletionChars);
        }

        /// <summary>
        /// Gets if auto indent chars must be serialized.
        /// </summary>
        public override bool ShouldSerializeAutoIndentChars()
        {
            return (new string(AutoIndentChars) != ParserConsts.DefaultVbAutoIndentChars);
        }

        /// <summary>
        /// Gets if
        /// the <see cref="Parser.Options" /> property must be serialized.
        /// </summary>
        public override bool ShouldSerializeOptions()
        {
            return (Options != ParserConsts.DefaultVbSyntaxOptions);
        }

        /// <summary>
        /// Gets the one-line comment symbol.
        /// </summary>
        public override string GetSingleLineComment()
        {
            // The apostrophe is the Visual Basic single-line comment marker.
            return "'";
        }

        /// <summary>
        /// Returns if parser supports content dividers.
        /// </summary>
        public override bool SupportsContentDividers()
        {
            return true;
        }

        /// <inheritdoc/>
        protected override void InitLanguage()
        {
            Scheme.FileType = "vb";
        }

        /// <inheritdoc/>
        protected override Tokenizer CreateTokenizer()
        {
            return new VbTokenizer(this);
        }

        /// <inheritdoc/>
        protected override void ProcessDividers(IList<int> dividers, SpanResolver resolver, Microsoft.CodeAnalysis.SyntaxNode? node)
        {
            // A null node ends this branch of the recursion.
            if (node == null)
                return;

            // The repository decides what counts as a divider; only the zero-based start line of
            // its span is recorded.
            if (Repository.IsContentDivider(node, out TextSpan span))
            {
                var lineSpan = resolver.GetLineSpan(span);
                dividers.Add(lineSpan.StartLinePosition.Line);
            }

            // Function and Sub blocks are checked themselves but not descended into, so nodes
            // inside method bodies never add dividers.
            if (node.IsKind(VisualBasic.SyntaxKind.FunctionBlock)
                || node.IsKind(VisualBasic.SyntaxKind.SubBlock))
            {
                return;
            }

            // Children are visited depth-first in tree order, so lines are added in document
            // order.
            var childNodes = node.ChildNodes();

            foreach (var childNode in childNodes)
                ProcessDividers(dividers, resolver, childNode);
        }

        /// <inheritdoc/>
        protected override void OutlineRegions(IList<IRange> ranges, SpanResolver resolver,
            Microsoft.CodeAnalysis.SyntaxNode node, int level)
        {
            // spans and texts act as a stack of open regions, and index points at the innermost
            // one.
            IList<TextSpan> spans = new List<TextSpan>();
            IList<string> texts = new List<string>();
            // An index of -1 means no region is open.
            int index = -1;
            string text = "...";

            // Trivia are scanned in document order across the whole node, so directives are met in
            // the order they appear in the source.
            var trivias = node.DescendantTrivia();
            foreach (var trivia in trivias)
            {
                // start of region
                if (trivia.IsKind(VisualBasic.SyntaxKind.RegionDirectiveTrivia))
                {
                    // Pushes a newly opened region.
                    index++;
                    // Level rises on open and falls before the range is built, so a range gets the
                    // level that was current outside it: called with 0, region A opens (1), nested
                    // B opens (2), B closes at 1, A closes at 0.
                    level++;
                    spans.Add(trivia.Span);

                    // use region's text if available
                    text = GetOutlineText(trivia);
                    texts.Add(text);
                }

                // end of region
                if (trivia.IsKind(VisualBasic.SyntaxKind.EndRegionDirectiveTrivia))
                {
                    // An End Region with no open region is ignored.
                    if (index >= 0 && index < spans.Count)
                    {
                        // The range runs from the start of the Region directive to the end of the
                        // matching End Region directive.
                        var span = new TextSpan(spans[index].Start, trivia.Span.End - spans[index].Start);

                        text = texts[index];
                        // Pops the region that was just closed.
                        spans.RemoveAt(index);
                        texts.RemoveAt(index);
                        index--;
                        level--;

                        var linePosition = resolver.GetLineSpan(span);
                        // Point takes the column as X and the line as Y.
                        var range = new OutlineRange(
                            new Point(linePosition.StartLinePosition.Character, linePosition.StartLinePosition.Line),
                            new Point(linePosition.EndLinePosition.Character, linePosition.EndLinePosition.Line),
                            level, text);
                        ranges.Add(range);
                    }
                }
            }
        }

        private string GetOutlineText(Microsoft.CodeAnalysis.SyntaxTrivia trivia)
        {
            // Removes the literal lowercase "#region" and all double quotes, so #region "Helpers"
            // yields Helpers. A bare directive leaves an empty string, which falls back to
            // "#region".
            string text = trivia.ToString().Replace("#region", string.Empty).Trim();
            text = text.Replace("\"", string.Empty);
            return
                text != string.Empty ? text : "#region";
        }

        /// <summary>
        /// Represents Visual Basic tokenizer.
        /// </summary>
        public class VbTokenizer : Tokenizer
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="VbTokenizer" /> class.
            /// </summary>
            /// <param name="parser">The parser.</param>
            public VbTokenizer(RoslynParser parser)
                : base(parser)
            {
            }
        }
    }
}
