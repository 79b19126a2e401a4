// Stand-in for the editor core's XML parser: lexes XML text and builds element, tag, attribute and data nodes.
using System;
using System.Collections.Generic;
using System.Drawing;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Parsers;
using Veldevik.Syntax.Parsers.Advanced;

namespace Veldevik.Syntax.Parsers
{
    public enum XmlLexerToken
    {
        None,
        OpenTag,
        CloseTag,
        TagName,
        Param,
        AttrName,
        Equal,
        Equal2,
        StringAttrVal,
        MarkupAttr,
        Content,
        WhiteSpace,
        OpenElement,
        CloseElement,
        CommentStart,
        CommentEnd,
        Preprocessor,
        PreprocessorStart,
        PreprocessorEnd,
        XmlDocRoot,
    }
}

namespace Veldevik.Syntax
{
    /// <summary>
    /// XML parser: each element is an OpenTag node (under its parent element) that holds its TagName node, a Param
    /// node over its attributes (Attribute nodes, each with its value), StringAttrVal nodes, then its content (Content
    /// nodes and child elements) and its CloseTag node.
    /// </summary>
    public class XmlParser : SyntaxParser
    {
        /// <summary>A node of this parser's tree.</summary>
        public class SyntaxNode : Parsers.Advanced.SyntaxNode
        {
            public SyntaxNode(Point position, string name) : base(position, name, 0) { }

            public SyntaxNode(Point position, string name, int nodeType) : base(position, name, nodeType) { }
        }

        private static readonly IComparer<ISyntaxNode> lineComparer = new NodeLineComparer();

        public XmlParser()
        {
            Delimiters = "<>/=\"' \t".ToCharArray();
        }

        /// <summary>Compares nodes by the lines they span: equal when the line of one lies in the other.</summary>
        public IComparer<ISyntaxNode> LineComparer => lineComparer;


        private class NodeLineComparer : IComparer<ISyntaxNode>
        {
            public int Compare(ISyntaxNode x, ISyntaxNode y)
            {
                int line = y.Position.Y;
                if (line < x.Range.StartPoint.Y) return 1;
                if (line > x.Range.EndPoint.Y) return -1;
                return 0;
            }
        }

        public override CodeCompletionType GetCompletionType(CodeCompletionArgs e)
        {
            if (e.CompletionType != CodeCompletionType.None) return e.CompletionType;
            return e.KeyChar == '\0' ? CodeCompletionType.Ident : GetCompletionType(e.KeyChar);
        }

        protected virtual ISyntaxNode GetNodeForCodeCompletion(ref Point position)
            => SyntaxTree?.Root?.FindNode(position);


        /// <summary>Style index of a lexer token.</summary>
        protected virtual int GetLexerStyle(int token) => 0;

        /// <summary>Moves currentPos past an identifier that starts at currentPos.</summary>
        protected virtual void LexIdent()
        {
            currentPos++;
            while (currentPos < source.Length && (char.IsLetterOrDigit(source[currentPos]) || source[currentPos] == '_' || source[currentPos] == ':' || source[currentPos] == '-' || source[currentPos] == '.'))
                currentPos++;
        }

        /// <summary>Called for the OpenTag node of each start tag once its attributes are parsed.</summary>
        protected virtual bool ParseParams(ISyntaxNode paramNode) => true;

        private Point PointAt(int index) => (Strings as Veldevik.Editor.TextSource.IStrings)?.GetPositionFromCharIndex(index) ?? PositionOf(index);

        public override void ReparseText(bool useThread, int first, int last)
        {
            StartParsing(FileName, first, last);
            SyntaxTree.Clear();
            var root = SyntaxTree.Root;
            root.Range = new Common.Range(Point.Empty, PositionOf(source.Length));
            ISyntaxNode current = root;
            while (currentPos < source.Length)
            {
                int start = currentPos;
                if (source[currentPos] != '<')
                {
                    int next = source.IndexOf('<', currentPos);
                    currentPos = next < 0 ? source.Length : next;
                    var text = source.Substring(start, currentPos - start);
                    if (text.Trim().Length > 0)
                        current.AddChild(new SyntaxNode(PositionOf(start), text.Trim(), (int)XmlNodeType.Data) { Range = new Common.Range(PositionOf(start), PositionOf(currentPos)) });
                    continue;
                }
                if (string.CompareOrdinal(source, currentPos, "<!--", 0, 4) == 0 || string.CompareOrdinal(source, currentPos, "<?", 0, 2) == 0 || string.CompareOrdinal(source, currentPos, "<!", 0, 2) == 0)
                {
                    var endMark = source[currentPos + 1] == '?' ? "?>" : source[currentPos + 2] == '-' ? "-->" : ">";
                    int end = source.IndexOf(endMark, currentPos + 2, StringComparison.Ordinal);
                    currentPos = end < 0 ? source.Length : end + endMark.Length;
                    continue;
                }
                if (currentPos + 1 < source.Length && source[currentPos + 1] == '/')
                {
                    int end = source.IndexOf('>', currentPos);
                    currentPos = end < 0 ? source.Length : end + 1;
                    var close = new SyntaxNode(PositionOf(start), XmlLexerToken.CloseTag.ToString(), (int)XmlLexerToken.CloseTag) { Range = new Common.Range(PositionOf(start), PositionOf(currentPos)) };
                    // The close tag ends the innermost open element of its name; elements left open inside it end there too.
                    var name = source.Substring(start + 2, Math.Max(0, currentPos - start - 3)).Trim();
                    var closed = current;
                    while (closed != root && closed.Name != name) closed = closed.Parent;
                    if (closed == root) closed = current;
                    if (closed != root)
                    {
                        for (var open = current; open != closed; open = open.Parent)
                            open.Range = new Common.Range(open.Position, PositionOf(start));
                        closed.AddChild(close);
                        closed.Range = new Common.Range(closed.Position, PositionOf(currentPos));
                        current = closed.Parent ?? root;
                    }
                    continue;
                }
                current = ParseStartTag(current, start);
            }
            Notify(new SyntaxParserEventArgs(true, true, first, last));
        }

        /// <summary>Parses a start tag at start; returns the element to add content to next.</summary>
        private ISyntaxNode ParseStartTag(ISyntaxNode parent, int start)
        {
            currentPos = start + 1;
            int nameStart = currentPos;
            if (currentPos < source.Length) LexIdent();
            var name = source.Substring(nameStart, currentPos - nameStart);
            var element = new SyntaxNode(PositionOf(start), name, (int)XmlLexerToken.OpenTag) { Options = SyntaxNodeOptions.SmartIndentScoped };
            parent.AddChild(element);
            element.AddChild(new SyntaxNode(PositionOf(nameStart), XmlLexerToken.TagName.ToString(), (int)XmlLexerToken.TagName) { Range = new Common.Range(PositionOf(nameStart), PositionOf(currentPos)) });
            var paramStart = PositionOf(currentPos);
            var param = new SyntaxNode(paramStart, XmlLexerToken.Param.ToString(), (int)XmlLexerToken.Param);
            element.AddChild(param);
            bool selfClosing = false;
            while (currentPos < source.Length && source[currentPos] != '>' && source[currentPos] != '<')
            {
                char ch = source[currentPos];
                if (ch == '/' && currentPos + 1 < source.Length && source[currentPos + 1] == '>') { selfClosing = true; currentPos++; break; }
                if (char.IsWhiteSpace(ch) || ch == '/') { currentPos++; continue; }
                int attrStart = currentPos;
                LexIdent();
                var attribute = new SyntaxNode(PositionOf(attrStart), source.Substring(attrStart, currentPos - attrStart), (int)XmlNodeType.Attribute);
                param.AddChild(attribute);
                while (currentPos < source.Length && char.IsWhiteSpace(source[currentPos])) currentPos++;
                if (currentPos < source.Length && source[currentPos] == '=')
                {
                    currentPos++;
                    while (currentPos < source.Length && char.IsWhiteSpace(source[currentPos])) currentPos++;
                    if (currentPos < source.Length && (source[currentPos] == '"' || source[currentPos] == '\''))
                    {
                        int valueStart = currentPos;
                        int end = source.IndexOf(source[currentPos], currentPos + 1);
                        currentPos = end < 0 ? source.Length : end + 1;
                        var value = source.Substring(valueStart, currentPos - valueStart);
                        var range = new Common.Range(PositionOf(valueStart), PositionOf(currentPos));
                        attribute.AddChild(new SyntaxNode(range.StartPoint, XmlNodeType.Attribute.ToString(), (int)XmlNodeType.Attribute) { Value = value, Range = range });
                        element.AddChild(new SyntaxNode(range.StartPoint, XmlLexerToken.StringAttrVal.ToString(), (int)XmlLexerToken.StringAttrVal) { Value = value, Range = range });
                    }
                }
                attribute.Range = new Common.Range(attribute.Position, PositionOf(currentPos));
            }

            // The Param node spans the attributes; its position is the tag's closing '>' (or where the tag breaks off).
            var paramEnd = PositionOf(currentPos);
            param.Position = paramEnd;
            param.Range = new Common.Range(paramStart, paramEnd);
            if (currentPos < source.Length && source[currentPos] == '>') currentPos++;
            ParseParams(param);
            element.Range = new Common.Range(element.Position, PositionOf(selfClosing ? currentPos : source.Length));
            return selfClosing ? parent : element;
        }
    }
}
