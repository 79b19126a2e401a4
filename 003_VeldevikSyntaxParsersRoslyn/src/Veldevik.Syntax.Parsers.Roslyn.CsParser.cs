/*
 * Specializes RoslynParser for C#. It resets and serializes smart-format, completion and indent
 * characters against the C# defaults in ParserConsts. It maps typed characters to completion kinds
 * and builds outline ranges from matched #region and #endregion trivia. Repositories are created
 * against the parser's solution and project name.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;

using Veldevik.Common;

using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Parsers.Roslyn.CodeCompletion;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Syntax;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// CS language parser. Uses roslyn for syntax tree and lexer.
    /// </summary>
    [System.ComponentModel.ToolboxItem(true)]
    [System.Drawing.ToolboxBitmap(typeof(RoslynParser), "Images.CsParser.Icon.bmp")]
    [System.ComponentModel.DesignerCategory("Code")]
    public class CsParser : RoslynParser
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CsParser"/> class.
        /// </summary>
        public CsParser() : this(Roslyn.CodeCompletion.CsSolution.DefaultSolution)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CsParser"/> class.
        /// </summary>
        /// <param name="roslynSolution">The workspace with project and symbols.</param>
        /// <remarks>
        /// If the workspace for the parser was not specified, the default workspace will be used
        /// (<see cref="CodeCompletion.CsSolution.DefaultSolution"/>).
        /// </remarks>
        public CsParser(IRoslynSolution roslynSolution) : base(roslynSolution)
        {
            RoslynSolution = roslynSolution;
        }

        /// <inheritdoc/>
        public override ICodeCompletionRepository CreateRepository()
        {
            // Copies ProjectName so the repository works on the same project as the parser.
            var repository = new CsRepository(this, RoslynSolution, true);
            repository.ProjectName = ProjectName;
            return repository;
        }

        /// <inheritdoc/>
        public override void ResetSmartFormatChars()
        {
            SmartFormatChars = ParserConsts.DefaultCsSmartFormatChars.ToCharArray();
        }

        /// <inheritdoc/>
        public override void ResetCodeCompletionChars()
        {
            // Uses the extended C# set rather than the normal one;
            // ShouldSerializeCodeCompletionChars compares against the same string, so after a
            // reset nothing is serialized.
            CodeCompletionChars = ParserConsts.DefaultCsExtendedCodeCompletionChars.ToCharArray();
        }

        /// <inheritdoc/>
        public override void ResetAutoIndentChars()
        {
            AutoIndentChars = ParserConsts.DefaultCsAutoIndentChars.ToCharArray();
        }

        /// <inheritdoc/>
        public override bool ShouldSerializeSmartFormatChars()
        {
            // Follows the designer's ShouldSerialize/Reset pairing: with SmartFormatChars {'}',
            // ';'} the joined string is "};", which equals the default, so false is returned.
            return new string(SmartFormatChars) != ParserConsts.DefaultCsSmartFormatChars;
        }

        /// <inheritdoc/>
        public override bool ShouldSerializeCodeCompletionChars()
        {
            return new string(CodeCompletionChars) != ParserConsts.DefaultCsExtendedCodeCompletionChars;
        }

        /// <inheritdoc/>
        public override bool ShouldSerializeAutoIndentChars()
        {
            return new string(AutoIndentChars) != ParserConsts.DefaultCsAutoIndentChars;
        }

        /// <inheritdoc/>
        public override CodeCompletionType GetCompletionType(char ch)
        {
            switch (ch)
            {
                case '>':
                    return CodeCompletionType.MemberAccess;
                case '"':
                case '\'':
                case '{':
                    // With the default options, which include CodeCompletionInString, a quote or
                    // '{' gives ExecCommand; without that flag it gives CaretAcessEdit.
                    if ((Options & SyntaxOptions.CodeCompletionInString) == 0)
                        return CodeCompletionType.CaretAcessEdit;
                    else
                        return CodeCompletionType.ExecCommand;
                // Parentheses and brackets follow the same flag: ExecCommandAndParameters when it
                // is set, CompleteArgsAndParameters when it is clear.
                case '(':
                case '[':
                    if ((Options & SyntaxOptions.CodeCompletionInString) == 0)
                        return CodeCompletionType.CompleteArgsAndParameters;
                    else
                        return CodeCompletionType.ExecCommandAndParameters;
                case ' ':
                case '=':
                    return CodeCompletionType.MethodParameter;
                case '/':
                    return CodeCompletionType.DocumentationComment;
                case '<':
                    return CodeCompletionType.ForceCodeCompletion;
                default:
                    // Characters not handled here, such as '.', fall through to the base parser's
                    // mapping.
                    return base.GetCompletionType(ch);
            }
        }

        /// <inheritdoc/>
        public override string GetSingleLineComment()
        {
            return "//";
        }

        /// <inheritdoc/>
        protected override void InitLanguage()
        {
            Scheme.FileType = "c#";
        }

        /// <inheritdoc/>
        protected override void OutlineRegions(
            IList<IRange> ranges,
            SpanResolver resolver,
            SyntaxNode node,
            int level)
        {
            // The two lists work as a stack of open regions, holding their start spans and labels,
            // and index points at the innermost one. level is a local copy, so changes to it do
            // not reach the caller.
            IList<Microsoft.CodeAnalysis.Text.TextSpan> foundSpans = new List<Microsoft.CodeAnalysis.Text.TextSpan>();
            IList<string> foundText = new List<string>();
            int index = -1;
            string text = "...";
            IEnumerable<SyntaxTrivia> trivia = node.DescendantTrivia();
            foreach (SyntaxTrivia item in trivia)
            {
                if (item.IsKind(SyntaxKind.RegionDirectiveTrivia))
                {
                    index++;
                    // Tracing from level 0: #region A raises level to 1 and #region B raises it to
                    // 2; the first #endregion lowers it to 1 and adds B at level 1, and the second
                    // adds A at level 0.
                    level++;
                    foundSpans.Add(item.Span);
                    text = GetOutlineText(item);
                    foundText.Add(text);
                }

                if (item.IsKind(SyntaxKind.EndRegionDirectiveTrivia))
                {
                    // An #endregion with no open #region is ignored.
                    if (index < 0 || index >= foundSpans.Count)
                        continue;

                    // The range runs from the start of the #region directive to the end of its
                    // matching #endregion.
                    var foundSpan = new Microsoft.CodeAnalysis.Text.TextSpan(
                        foundSpans[index].Start, item.Span.End - foundSpans[index].Start);

                    text = foundText[index];
                    foundSpans.RemoveAt(index);
                    foundText.RemoveAt(index);
                    index--;
                    level--;
                    var span = resolver.GetLineSpan(foundSpan);
                    // Point holds X as the column and Y as the line, taken from the resolver's
                    // zero-based line positions.
                    var start = new System.Drawing.Point(
                        span.StartLinePosition.Character, span.StartLinePosition.Line);
                    var end = new System.Drawing.Point(
                        span.EndLinePosition.Character, span.EndLinePosition.Line);
                    ranges.Add(new OutlineRange(start, end, level, text));
                }
            }
        }

        /// <summary>
        /// "#region Fields" gives "Fields"; a bare "#region" leaves an empty label, which is
        /// replaced by "#region".
        /// </summary>
        private string GetOutlineText(SyntaxTrivia trivia)
        {
            string result = trivia.ToString().Replace("#region", string.Empty).Trim();
            if (result == string.Empty)
                return "#region";
            return result;
        }

        /// <summary>
        /// Represents <c>cs</c> file lexer.
        /// </summary>
        public class CsTokenizer : RoslynParser.Tokenizer
        {
            /// <summary>
            /// Initializes a new instance of the <see cref="CsTokenizer"/> class.
            /// </summary>
            /// <param name="parser">The instance of <see cref="RoslynParser"/>.
            /// </param>
            public CsTokenizer(RoslynParser parser)
                : base(parser)
            {
            }
        }
    }
}
