/*
 * Adapts the XML parser to XAML by swapping in XAML delimiters, completion characters and option
 * flags, and by handing completion requests to the XAMLRepository it creates. Each ReparseText
 * empties Namespaces before the base reparse, and ParseParams adds root-level xmlns: aliases back
 * into it. CodeCompletion maps the key to a completion type and finds the nearest element or data
 * node. It cuts the typed name to its last dotted part and lets the repository fill e.Provider,
 * then picks a list entry to select. Smart indent walks the syntax tree down to the target line
 * and counts the scoped nodes that stay open past it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.XAML
{
    public class XAMLParser : XmlParser
    {
        public XAMLParser()
            : base()
        {
            // Maps an alias (the text after "xmlns:") to its declared value without quotes; it is
            // emptied and refilled on every ReparseText.
            Namespaces = new Dictionary<string, string>();
            this.Delimiters = XAMLConsts.DefaultDelimibers.ToCharArray();
        }

        /// <summary>
        /// Yields null when CompletionRepository is some other ICodeCompletionRepository
        /// implementation.
        /// </summary>
        public IXAMLRepository Repository => CompletionRepository as IXAMLRepository;
        
        internal IDictionary<string, string> Namespaces { get; }

        public override void ResetOptions()
        {
            this.Options = XAMLConsts.DefaultXAMLOptions;
        }

        public override ICodeCompletionRepository CreateRepository()
        {
            // The repository gets this parser and the syntax tree that is current when it is
            // created.
            return new XAMLRepository(this, this.SyntaxTree);
        }

        public override void CodeCompletion(string text, StringItemInfo[] textData, Point position, CodeCompletionArgs e)
        {
            e.CompletionType = GetCompletionType(e);

            if (e.CompletionType == CodeCompletionType.None)
                return;

            IListMembers list;

            switch (e.CompletionType)
            {
                // Snippets use the parser's CodeSnippets provider with a zero interval, unlike the
                // default branch, which uses DefaultCompletionDelay.
                case CodeCompletionType.Snippets:
                    e.Provider = CodeSnippets;
                    e.Interval = 0;
                    break;
                case CodeCompletionType.QuotationMark:
                    e.Interval = 0;
                    break;
                case CodeCompletionType.Symbols:
                case CodeCompletionType.Ident:
                case CodeCompletionType.Space:

                    var pointCompl = position;

                    // When a key was typed (KeyChar non-zero), the lookup point steps back one
                    // column so that the node holding the typed character is found. For example,
                    // '<' typed at X=5 is looked up at X=4, and Math.Max keeps X=0 at 0.
                    var point = e.KeyChar == 0 ? position : new Point(Math.Max(0, position.X - 1), position.Y);

                    // The reparse must come before the node lookup so that the tree includes the
                    // text just typed.
                    if (e.NeedReparse)
                        ReparseText();

                    // The lookup may move point to the start of the found node; the Symbols check
                    // below compares that moved point with the caret.
                    var node = GetNodeForCodeCompletion(ref point);

                    // Data (text content) nodes get no member completion.
                    if (node != null && node.NodeType != (int)XmlNodeType.Data)
                    {
                        string name;
                        // The element's own name is used only when the element starts on the caret
                        // line; otherwise the repository receives an empty name.
                        if (node.NodeType == (int)XmlNodeType.Node && node.Position.Y == position.Y)
                            name = node.Name;
                        else
                            name = string.Empty;

                        if (!string.IsNullOrEmpty(name))
                        {
                            // If the element has a string attribute value that ends left of the
                            // caret, the caret is already past the element name, so the name is
                            // cleared.
                            var strAttrVal = node.FindAttribute(XmlLexerToken.StringAttrVal.ToString());

                            if (strAttrVal != null)
                            {
                                if (strAttrVal.Range.EndPoint.X < position.X)
                                    name = string.Empty;
                            }
                        }

                        // A dotted name such as "Grid.Row" is cut to "Row". Because
                        // RemoveEmptyEntries is set, a trailing dot as in "Grid." leaves "Grid".
                        if (name.Contains("."))
                            name = name.Split(new string[] { "." }, StringSplitOptions.RemoveEmptyEntries).ToList().Last();

                        // The repository may set e.Provider, and it can change name through the
                        // ref parameter before that name is matched against the list.
                        Repository.CodeCompletion(position, e, node, text, ref name);

                        list = e.Provider as IListMembers;

                        if (list != null)
                        {
                            // The list shows member descriptions but hides result types and
                            // qualifiers.
                            list.ShowDescriptions = true;
                            list.ShowResults = false;
                            list.ShowQualifiers = false;

                            if (list.Count > 0)
                            {
                                var index = 0;
                                // An existing list selection takes priority; FindMember is only
                                // called when there is none, and otherwise index stays 0.
                                var selIndex = list.SelIndex;

                                if (selIndex >= 0 || FindMember(name, list, out index))
                                {
                                    if (e.CompletionType == CodeCompletionType.Symbols)
                                    {
                                        // For Symbols, e.SelIndex is set only when a selection
                                        // already exists or the lookup point differs from the
                                        // caret. The point differs after a typed key stepped it
                                        // back, or when the node lookup moved it to a node start.
                                        if (selIndex >= 0 || !point.Equals(pointCompl))
                                            e.SelIndex = selIndex >= 0 ? selIndex : index;
                                    }
                                }

                                // When selIndex is negative, the list selection becomes whatever
                                // index FindMember wrote, whether or not it found a match.
                                list.SelIndex = selIndex >= 0 ? selIndex : index;
                            }
                        }
                    }

                    break;
                // Method hints show parameters without qualifiers; this branch leaves e.Provider
                // as it already is.
                case CodeCompletionType.HintMethod:
                    list = e.Provider as IListMembers;
                    if (list != null)
                    {
                        list.ShowParams = true;
                        list.ShowQualifiers = false;
                    }
                    break;
                default:
                    e.Interval = SyntaxConsts.DefaultCompletionDelay;
                    break;
            }

            // The list is shown only when the provider has at least one item, and Notify is raised
            // only when e.Notify also asks for it.
            e.NeedShow = e.Provider != null && e.Provider.Count > 0;
            if (e.NeedShow && e.Notify)
                Notify(e);
        }

        public override void ReparseText(bool useThread)
        {
            // On the threaded path a StopParseException ends the reparse quietly; the direct path
            // lets it reach the caller.
            if (useThread)
            {
                try
                {
                    ReparseText();
                }
                catch (StopParseException)
                {
                }
            }
            else
                ReparseText();
        }

        public override void ReparseText()
        {
            // Clearing first means an xmlns declaration removed from the text does not survive
            // into the new alias table.
            Namespaces.Clear();

            base.ReparseText();
        }

        public override void ResetCodeCompletionChars()
        {
            this.CodeCompletionChars = XAMLConsts.DefaultCodeCompletionChars.ToCharArray();
        }

        public override void ResetAutoIndentChars()
        {
            this.AutoIndentChars = XAMLConsts.DefaultXAMLAutoIndentChars.ToCharArray();
        }

        /// <summary>
        /// Each ShouldSerialize method compares with the XAMLConsts defaults, so a value is
        /// reported as worth saving only when it differs from them.
        /// </summary>
        public override bool ShouldSerializeCodeCompletionChars()
        {
            return new string(CodeCompletionChars) != XAMLConsts.DefaultCodeCompletionChars;
        }

        public override bool ShouldSerializeAutoIndentChars()
        {
            return new string(AutoIndentChars) != XAMLConsts.DefaultXAMLAutoIndentChars;
        }

        public override bool ShouldSerializeOptions()
        {
            return this.Options != XAMLConsts.DefaultXAMLOptions;
        }

        /// <summary>
        /// '.', ':', '&lt;' and '{' start identifier completion, '&gt;' starts symbol completion
        /// and a space starts space completion; any other character is left to the base parser.
        /// </summary>
        public override CodeCompletionType GetCompletionType(char ch)
        {
            switch (ch)
            {
                case '.':
                case ':':
                case '<':
                case '{':
                    return CodeCompletionType.Ident;
                case '>':
                    return CodeCompletionType.Symbols;
                case ' ':
                    return CodeCompletionType.Space;
            }

            return base.GetCompletionType(ch);
        }

        public override string GetSmartIndentString(int index, bool autoIndent, bool useSpaces, int spacesInTab)
        {
            // The reparse keeps the tree in step with the text before measuring. The level is
            // multiplied into spaces or written as tabs: level 2 with spacesInTab 4 gives eight
            // spaces or two tabs, and a level of 0 or below gives an empty string.
            ReparseText();

            var actualPosition = false;

            var indent = GetSmartIndent(index, autoIndent, out actualPosition);

            if (indent <= 0)
                return string.Empty;

            return useSpaces ?  new string(' ', spacesInTab * indent) : new string('\t', indent);
        }

        /// <summary>
        /// Descends from the root one node at a time, using FindNode with LineComparer to follow
        /// the nodes that cover line index. Returns -1 when no scoped node along the path counts.
        /// </summary>
        public override int GetSmartIndent(int index, bool autoIndent, out bool actualPosition)
        {
            var indent = -1;

            var root = this.SyntaxTree.Root;

            ISyntaxNode scopedNode = null;

            // A probe node at column 0 of the target line, used only for line comparison during
            // the descent.
            var position = new SyntaxNode(new Point(0, index), string.Empty);

            actualPosition = false;

            while (root != null)
            {
                // A node carrying any of the three smart-indent flags becomes the candidate
                // scopedNode, but only a node that is purely Scoped adds a level.
                if ((root.Options & SyntaxNodeOptions.SmartIndentScoped) != 0 ||
                    (root.Options & SyntaxNodeOptions.SmartIndentOpen) != 0 ||
                    (root.Options & SyntaxNodeOptions.SmartIndentClose) != 0)
                {
                    if ((root.Options & SyntaxNodeOptions.SmartIndentClose) == 0 &&
                        (root.Options & SyntaxNodeOptions.SmartIndentOpen) == 0)
                    {
                        if (root.Range.EndPoint.Y > index)
                            indent = indent < 0 ? 1 : indent + 1;
                    }
                    scopedNode = root;
                }

                // The descent stops once the first non-root node that starts on the target line
                // has been counted, so its children are never visited.
                if (root.Position.Y == index && root != this.SyntaxTree.Root)
                    break;

                root = root.FindNode(position, LineComparer);
            }

            if (!autoIndent)
            {
                // Only when no auto-indent is requested does the innermost scoped node refine the
                // level and report through actualPosition.
                if (indent >= 0 && scopedNode != null)
                    indent = scopedNode.GetIndent(index, indent, ref actualPosition);
            }

            return indent;
        }

        protected override void LexIdent()
        {
            // The first character is taken without checking. The loop then accepts ASCII letters,
            // digits, '_', ':', '-' and '.', so "x:Name" and "Grid.Row" each lex as one
            // identifier, and a non-ASCII letter ends it.
            currentPos++;

            var end = source.Length;

            while (currentPos < end)
            {
                var ch = source[currentPos];

                if (ch >= 'a' && ch <= 'z' || ch >= 'A' && ch <= 'Z' || ch >= '0' && ch <= '9' || ch == '_' || ch == ':' || ch == '-' || ch == '.')
                    currentPos++;
                else
                    break;
            }
        }

        protected override int GetLexerStyle(int token)
        {
            // Returns a style index for each lexer token; any token not listed gets 6.
            switch (token)
            {
                case (int)XmlLexerToken.XmlDocRoot:
                case (int)XmlLexerToken.CommentStart:
                case (int)XmlLexerToken.CommentEnd:
                case (int)XmlLexerToken.PreprocessorStart:
                case (int)XmlLexerToken.PreprocessorEnd:
                case (int)XmlLexerToken.OpenElement:
                case (int)XmlLexerToken.CloseElement:
                    return 5;
                case (int)XmlLexerToken.StringAttrVal:
                    return 7;
                case (int)XmlLexerToken.AttrName:
                    return 9;
                case (int)XmlLexerToken.Equal:
                    return 2;
                case (int)XmlLexerToken.MarkupAttr:
                case (int)XmlLexerToken.Preprocessor:
                    return 5;
                case (int)XmlLexerToken.Equal2:
                    return 3;
                default:
                    return 6;
            }
        }

        protected override ISyntaxNode GetNodeForCodeCompletion(ref Point position)
        {
            // Climbs from the base result to the nearest element or data node and moves position
            // to that node's start. It returns null when no ancestor qualifies.
            var node = base.GetNodeForCodeCompletion(ref position);

            while (node != null)
            {
                var nodeType = node.NodeType;
                if (nodeType == (int)XmlNodeType.Node || nodeType == (int)XmlNodeType.Data)
                {
                    position = node.Position;
                    break;
                }
                node = node.Parent;
            }

            return node;
        }

        protected override void InitDefaultStyles()
        {
            AddStyle(StringConsts.IdentsInternalName, SyntaxConsts.DefaultIndentsForeColor);
            AddStyle(StringConsts.NumbersInternalName, SyntaxConsts.DefaultNumbersForeColor);
            AddStyle(StringConsts.ReswordsInternalName, SyntaxConsts.DefaultReswordForeColor);
            AddStyle(StringConsts.CommentsInternalName, SyntaxConsts.DefaultCommentsForeColor, System.Drawing.FontStyle.Regular, true);
            AddStyle(StringConsts.XMLCommentsInternalName, SyntaxConsts.DefaultXmlCommentsForeColor, System.Drawing.FontStyle.Regular, false);
            AddStyle(StringConsts.SymbolsInternalName, SyntaxConsts.DefaultSymbolForeColor);
            AddStyle(StringConsts.WhiteSpaceInternalName, Color.Empty);
            AddStyle(StringConsts.StringsInternalName, SyntaxConsts.DefaultStringsForeColor, System.Drawing.FontStyle.Regular, false);
            AddStyle(StringConsts.DirectivesInternalName, SyntaxConsts.DefaultDirectivesForeColor);
            AddStyle(StringConsts.HTMLParamsInternalName, SyntaxConsts.DefaultHtmlParamsForeColor);
            AddStyle(StringConsts.SyntaxErrorsInternalName, SyntaxConsts.DefaultSyntaxErrorsForeColor);
            AddStyle(StringConsts.CodeSnippetsInternalName, Color.Black, SyntaxConsts.DefaultCodeSnippetBackColor, System.Drawing.FontStyle.Regular, false);
        }

        protected override bool ParseParams(ISyntaxNode paramNode)
        {
            // Aliases are collected only for parameter nodes whose grandparent is the tree root,
            // that is, attributes of the top-level element.
            var result = base.ParseParams(paramNode);

            if (paramNode.Parent?.Parent == this.SyntaxTree?.Root)
            {
                // Only attribute children are checked; the array is a snapshot taken before the
                // loop starts.
                var nodes = paramNode.ChildList.Where(x => x.NodeType == (int)XmlNodeType.Attribute).ToArray();

                foreach (var node in nodes)
                {
                    if (node.Name.StartsWith("xmlns:"))
                    {
                        // The declared value sits in a child found under the Attribute node-type
                        // name; a declaration without one is skipped.
                        var attr = node.FindAttribute(XmlNodeType.Attribute.ToString());
                        
                        if (attr != null)
                        {
                            var alias = node.Name.Replace("xmlns:", string.Empty);
                            // For xmlns:local="clr-namespace:App", the alias "local" maps to
                            // clr-namespace:App with the surrounding quotes removed.
                            var @namespace = attr.Value.ToString().Trim('"');
                            var existing = string.Empty;

                            // A repeated alias overwrites the earlier value, so the last
                            // declaration wins.
                            if (Namespaces.TryGetValue(alias, out existing))
                                Namespaces[alias] = @namespace;
                            else
                                Namespaces.Add(alias, @namespace);
                        }
                    }
                }
            }
            
            return result;
        }
    }
}
