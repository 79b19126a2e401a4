/*
 * Builds code-completion lists for a XAML editor. On each completion request it reads the current
 * line text and the syntax node under the caret to work out the context: a tag name, a name
 * qualified by '.' or ':', an attribute value, or a '{...}' binding expression. It then fills a
 * new XAMLListMembers provider from its tables of types, resources, namespaces and bindings.
 * XAMLTypeLoader fills those tables in the constructor, and public methods can extend or clear
 * them later. When the owner is an XAMLParser, its prefix-to-namespace map resolves prefixes, and
 * namespaces it declares are loaded on demand before each list is built. StringUtils supplies the
 * word and delimiter scanning used throughout.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.XAML
{
    /// <summary>
    /// Repository for <see cref="XAMLParser"/>.
    /// </summary>
    public class XAMLRepository : CodeCompletionRepository, IXAMLRepository
    {
        /// <summary>
        /// Common base for entries in a namespace's element list; the fill methods show Name as the
        /// entry text and match it with case-sensitive string.Compare.
        /// </summary>
        internal class BaseMemberInfo
        {
            /// <summary>
            /// Gets or sets item name.
            /// </summary>
            public string Name { get; set; }
        }

        /// <summary>
        /// Contents of one namespace loaded from an assembly. Elements holds both TypeInfo and
        /// TypeMemberInfo entries, and FillStaticProperties and FillStaticParams tell them apart by
        /// runtime type.
        /// </summary>
        internal class NameSpaceInfo
        {
            /// <summary>
            /// Gets or sets namespace name.
            /// </summary>
            public string Name { get; set; } = string.Empty;

            /// <summary>
            /// Gets or sets namespace elements.
            /// </summary>
            public IList<BaseMemberInfo> Elements { get; set; } = new List<BaseMemberInfo>();
        }

        /// <summary>
        /// A type with its members. ParentName is a comma-separated list of element names;
        /// FillTypes offers a resource entry only while the caret's scope matches one of them.
        /// </summary>
        internal class TypeInfo : BaseMemberInfo
        {
            /// <summary>
            /// Gets or sets parent type.
            /// </summary>
            public string ParentName { get; set; } = string.Empty;

            /// <summary>
            /// Gets or sets type properties and methods.
            /// </summary>
            public IList<TypeMemberInfo> Members { get; set; } = new List<TypeMemberInfo>();
        }

        /// <summary>
        /// Member of a type. Its flags choose the lists it appears in: IsStatic for qualified
        /// property lists, IsInstanceParam for attribute lists on an element, and IsStaticParam for
        /// qualified attribute lists. Values is split on commas to suggest attribute values.
        /// </summary>
        internal class TypeMemberInfo : BaseMemberInfo
        {
            /// <summary>
            /// Gets or sets property or method type.
            /// </summary>
            public string? TypeName { get; set; }

            /// <summary>
            /// Gets or sets whether the property is static or not.
            /// </summary>
            public bool IsStatic { get; set; }

            /// <summary>
            /// Gets or sets wheter the item is parameter that can be used in instanse declaration.
            /// </summary>
            public bool IsInstanceParam { get; set; }

            /// <summary>
            /// Gets or sets wheter the item is parameter that can be used in static declaration.
            /// </summary>
            public bool IsStaticParam { get; set; }

            /// <summary>
            /// Gets or sets property values separated with comma.
            /// </summary>
            public string Values { get; set; } = string.Empty;
        }

        /// <summary>
        /// Indexes into the image strips loaded by LoadImages, set as ImageIndex on list entries by
        /// kind: namespace prefixes (also used for type names and binding names), enum values,
        /// types, properties and templates.
        /// </summary>
        private const int NamespaceIndex = 2;
        private const int EnumIndex = 6;
        private const int EventIndex = 7;
        private const int TypeIndex = 8;
        private const int PropertyIndex = 11;
        private const int TemplateIndex = 44;
        /// <summary>
        /// Parser that created this repository. It supplies delimiters and node lookup by position;
        /// when it is an XAMLParser it also supplies the prefix-to-namespace map. CodeCompletion
        /// dereferences it without a null check.
        /// </summary>
        private ISyntaxParser? owner;
        private ImageList? internalImages;
        private ImageList? internalImagesHighDpi;
        private AlphaImageList? internalAlphaImages;
        private AlphaImageList? internalAlphaImagesHighDpi;
        /// <summary>
        /// Template names added by InitTemplates; FillTemplates lists them, and DoClosePopup
        /// expands the chosen one.
        /// </summary>
        private IList<string> templates = new List<string>();
        /// <summary>
        /// Cache of HasStaticProperty results keyed by type name; ClearTypeInfos empties it
        /// together with the tables it is derived from.
        /// </summary>
        private IDictionary<string, bool> staticProperties = new Dictionary<string, bool>();
        /// <summary>
        /// Additional type entries, searched after typeInfos by GetTypeByName and listed by
        /// FillTypes only under a matching parent.
        /// </summary>
        private IDictionary<string, TypeInfo> resources = new Dictionary<string, TypeInfo>();
        /// <summary>
        /// Loaded namespaces keyed by full name, that is, the value side of the parser's Namespaces
        /// map, not the prefix.
        /// </summary>
        private IDictionary<string, NameSpaceInfo> nameSpaces = new Dictionary<string, NameSpaceInfo>();
        /// <summary>
        /// Main type table keyed by type name; FillTypes lists every entry as a tag suggestion.
        /// </summary>
        private IDictionary<string, TypeInfo> typeInfos = new Dictionary<string, TypeInfo>();
        /// <summary>
        /// Binding names mapped to the type names they suit; FillBindingMembers uses it when no
        /// binding name has been typed yet.
        /// </summary>
        private IDictionary<string, IList<string>> bindings = new Dictionary<string, IList<string>>();
        /// <summary>
        /// Binding names mapped to the property names offered after that binding name has been
        /// typed.
        /// </summary>
        private IDictionary<string, IList<string>> bindingTypes = new Dictionary<string, IList<string>>();

        /// <summary>
        /// Initializes a new instance of the <see cref="XAMLRepository"/> class.
        /// </summary>
        /// <param name="owner">Owner of new instance.</param>
        /// <param name="syntaxTree">Tree of new instance.</param>
        public XAMLRepository(ISyntaxParser? owner, ISyntaxTree syntaxTree)
            : base(true, syntaxTree)
        {
            this.owner = owner;
            // Order matters: images first, then the default type tables, then templates.
            // InitTemplates is virtual, so an override runs here, before any derived constructor
            // body.
            LoadImages();
            XAMLTypeLoader.LoadTypesFromXml(typeInfos, bindings, bindingTypes, resources, nameSpaces);
            InitTemplates();
        }

        /// <summary>
        /// Finalizes an instance of the <see cref="XAMLRepository"/> class.
        /// </summary>
        ~XAMLRepository()
        {
            // Dispose(false) follows the standard dispose pattern for calls made from the
            // finalizer.
            Dispose(false);
        }

        /// <inheritdoc/>
        public override ImageList? Images => internalImages;

        /// <inheritdoc/>
        public override AlphaImageList? AlphaImages => internalAlphaImages;

        /// <inheritdoc/>
        public override ImageList? ImagesHighDpi => internalImagesHighDpi;

        /// <inheritdoc/>
        public override AlphaImageList? AlphaImagesHighDpi => internalAlphaImagesHighDpi;

        /// <inheritdoc/>
        public void CodeCompletion(Point position, CodeCompletionArgs e, ISyntaxNode? node, string text, ref string name)
        {
            // With no completion requested, e is left untouched.
            if (e.CompletionType == CodeCompletionType.None)
            {
                return;
            }

            // endPosition stays (-1,-1) unless a word is found under the caret. postWord starts as
            // the whole line and is narrowed to that word.
            Point endPosition = new Point(-1, -1);
            Point startPosition = position;
            string postWord = text;

            // Only the three tag completion types are handled; any other type falls through and
            // leaves e unchanged.
            switch (e.CompletionType)
            {
                case CodeCompletionType.CompleteTag:
                case CodeCompletionType.CompleteOpenTag:
                case CodeCompletionType.CompleteTagEndIndent:
                    if (e.CompletionType == CodeCompletionType.CompleteTag)
                    {
                        // Offers a single closing-tag entry when the caret sits one column right
                        // of the node's Param attribute and the node has no CloseTag child; for a
                        // node named Grid the entry is "|</Grid>".
                        var attr = node!.FindAttribute(XmlLexerToken.Param.ToString());
                        if (attr != null)
                        {
                            if (new Point(attr.Position.X + 1, attr.Position.Y).Equals(position) && node.FindNode((int)XmlLexerToken.CloseTag) == null)
                            {
                                var listMembers = new XAMLListMembers();
                                var closeTag = listMembers.AddListMember();
                                closeTag.Name = "|</" + node.Name + ">";
                                listMembers.Add(closeTag);
                                listMembers.SelIndex = 0;
                                listMembers.UseHtmlFormatting = false;
                                e.Provider = listMembers;
                                e.SelIndex = 0;
                                e.StartPosition = position;
                                return;
                            }
                        }
                    }

                    // left starts at the caret column. If the caret is on whitespace or a
                    // delimiter and the previous character is neither whitespace nor '}', step
                    // back one so the word just typed is examined. Example: "<Button x" with the
                    // caret on the space at 7 gives left 6 ('n').
                    int left = position.X;

                    if (left > 0 && left < text.Length
                        && (StringUtils.IsWhitespace(text[left]) || IsDelimiter(text[left])))
                    {
                        if (!StringUtils.IsWhitespace(text[left - 1]) && text[left - 1] != '}')
                        {
                            left--;
                        }
                    }

                    // incomplete is true when the caret touches a word. At the end of the line the
                    // previous character is checked instead: for "a Wi" with left 4, text[3] is
                    // 'i', so the result is true.
                    bool incomplete = (left >= 0 && left < text.Length)
                        ? !IsDelimiter(text[left])
                        : (left > 0 && left <= text.Length) && !IsDelimiter(text[left - 1]);
                    bool completeParams = true;
                    // Nearest OpenTag node at or above node, or null if none exists; when null,
                    // node itself is passed on.
                    var openTagNode = FindOpenTagNode(node!);
                    int wordEnd = 0;

                    // When a word is found it becomes the replaced range. Example: "a Butt" with
                    // left 6 gives wordBegin 2 and wordEnd 5, so the start is 2, the end column is
                    // 6, and postWord is "Butt".
                    if (incomplete && GetWord(text, left, out int wordBegin, out wordEnd))
                    {
                        startPosition.X = wordBegin;
                        endPosition = new Point(wordEnd + 1, position.Y);
                        postWord = postWord.Substring(wordBegin, wordEnd - wordBegin + 1);
                    }

                    string paramName = string.Empty;
                    var paramNode = owner!.GetNodeAt(position);
                    // paramName receives the attribute name only when the caret is inside that
                    // attribute's value; paramRange is null otherwise.
                    bool paramValue = IsInsideParamValue(paramNode!, position, ref paramName, out var paramRange);

                    bool isBinding = false;
                    int bindingBegin = -1;

                    if (paramValue)
                    {
                        // A value is treated as a binding when its text after the attribute start
                        // begins with '{'. The binding stops counting once the caret is past the
                        // first '}' found inside the attribute range.
                        var tag = text.Substring(paramRange.StartPoint.X + 1).Trim();
                        isBinding = (paramRange.StartPoint.X + 1 < text.Length)
                            && tag.Trim().StartsWith("{");
                        if (isBinding)
                        {
                            bindingBegin = text.IndexOf('{', paramRange.StartPoint.X + 1);
                            int bindingEnd = bindingBegin > 0
                                ? text.IndexOf('}', bindingBegin + 1)
                                : -1;
                            if (bindingEnd > 0 && bindingEnd <= paramRange.EndPoint.X && position.X > bindingEnd)
                            {
                                isBinding = false;
                            }
                        }
                    }

                    // Typing '.' or ':' marks a qualified name. NeedCodeCompletion may also set
                    // this flag while scanning backwards.
                    bool isDelimetr = e.KeyChar == '.'
                        || e.KeyChar == ':';

                    // Completion goes ahead when the backward scan finds a trigger, or when the
                    // caret is in the value of an ordinary attribute, which yields a value list.
                    // NeedCodeCompletion also moves left to the trigger character it stopped on,
                    // and hideCloseTag reads that position below.
                    if (NeedCodeCompletion(
                        openTagNode != null ? openTagNode : node!,
                        ref postWord,
                        text,
                        ref left,
                        position.Y,
                        incomplete,
                        ref completeParams,
                        ref isDelimetr,
                        isBinding)
                        || (!isBinding && !string.IsNullOrEmpty(paramName)))
                    {
                        if (completeParams)
                        {
                            // Attribute names are offered only when the node under the caret
                            // really lies in a tag's attribute area.
                            if (!IsPosInsideParams(paramNode, position))
                            {
                                completeParams = false;
                            }
                        }

                        bool hideCloseTag;
                        // hideCloseTag means names must bring their own '<'. For CompleteTag that
                        // is when the trimmed line does not start with '<', or when the caret is
                        // not in a word and left is on something other than '<' or '.'.
                        if (e.CompletionType == CodeCompletionType.CompleteTag)
                        {
                            hideCloseTag = !text.Trim().StartsWith("<")
                                || (!incomplete && left >= 0 && left < text.Length && text[left] != '<'
                                && text[left] != '.');
                        }
                        else
                        {
                            hideCloseTag = (left >= 0 && left < text.Length)
                            ? text[left] != '<' && text[left] != '.' && !completeParams
                            : !text.Trim().StartsWith("<");
                        }

                        // Attribute names get '="' + caret marker + '"' appended. When tag names
                        // are offered without a '<' present, insertText becomes "<", which
                        // CreateListMember puts in front of the name; for example, Button becomes
                        // "<Button".
                        string insertText = completeParams && string.IsNullOrEmpty(paramName)
                                ? string.Format("=\"{0}\"", SyntaxConsts.DefaultCaretSymbol)
                                : string.Empty;
                        if (!completeParams && hideCloseTag)
                        {
                            insertText = "<";
                        }

                        if (incomplete && !string.IsNullOrEmpty(insertText))
                        {
                            // Scans right past the replaced word up to the first non-delimiter. If
                            // an '=' is met on the way, including as that first non-delimiter, the
                            // attribute is already assigned, so nothing is appended. Example:
                            // replacing "Wid" in "Wid="5"" clears insertText.
                            for (int i = Math.Max(wordEnd + 1, position.X); i < text.Length; i++)
                            {
                                char ch = text[i];
                                if (ch == '=')
                                {
                                    insertText = string.Empty;
                                }

                                if (!IsDelimiter(ch))
                                {
                                    break;
                                }
                            }
                        }

                        // Loads any namespaces newly declared in the document, so the prefix
                        // lookups in the fill methods can find them.
                        UpdateNamespaces();

                        if (isBinding)
                        {
                            // With no word typed inside a binding, the replacement starts right
                            // after the '{'.
                            if (bindingBegin > 0 && bindingBegin < startPosition.X && string.IsNullOrWhiteSpace(postWord))
                            {
                                startPosition.X = bindingBegin + 1;
                            }

                            bool insertPropName = true;
                            bool insertValue = true;

                            // Looks right of the caret past the current word and any spaces. A '}'
                            // next means a closing brace is not added; an '=' next means neither a
                            // brace nor '=' is added. Example: "{Binding}" with the caret before
                            // '}' clears insertPropName.
                            int bindingEnd = position.X;
                            if (bindingEnd >= 0 && bindingEnd < text.Length)
                            {
                                while (bindingEnd < text.Length && char.IsLetterOrDigit(text[bindingEnd]))
                                {
                                    bindingEnd++;
                                }

                                while (bindingEnd < text.Length)
                                {
                                    char chh = text[bindingEnd];
                                    if (chh == '}')
                                    {
                                        insertPropName = false;
                                        break;
                                    }

                                    if (chh == '=')
                                    {
                                        insertPropName = false;
                                        insertValue = false;
                                        break;
                                    }

                                    if (!StringUtils.IsWhitespace(chh))
                                    {
                                        break;
                                    }

                                    bindingEnd++;
                                }
                            }

                            e.Provider = FillBindingMembers(node!, paramName, postWord, insertPropName, insertValue);
                        }
                        else
                        {
                            // Outside bindings, a known attribute name selects the value list;
                            // otherwise names of tags, attributes or qualified members are listed.
                            if (!string.IsNullOrEmpty(paramName))
                            {
                                e.Provider = FillMembers(node!, paramName);
                            }
                            else
                            {
                                e.Provider = FillMembers(e.CompletionType, openTagNode != null ? openTagNode : node!, completeParams, postWord, isDelimetr, insertText);
                            }
                        }
                    }

                    // Positions are set even when no provider was assigned in this call.
                    e.StartPosition = startPosition;
                    e.DisplayPosition = startPosition;
                    e.EndPosition = endPosition;

                    // The partial attribute name is reported back through name only when
                    // completing attributes over a word.
                    if (completeParams && incomplete)
                    {
                        name = postWord;
                    }

                    break;
            }
        }

        /// <inheritdoc/>
        public void AddTypeInfoFromTypes(Type[] types)
        {
            // Each type is passed to AddTypeInfoFromType in array order.
            foreach (var type in types)
            {
                AddTypeInfoFromType(type);
            }
        }

        /// <inheritdoc/>
        public void AddTypeInfoFromType(Type type)
        {
            XAMLTypeLoader.LoadTypeInfoFromType(typeInfos, type);
        }

        /// <inheritdoc/>
        public void LoadTypesFromXml(string path, bool keepExisting = true)
        {
            // Fills typeInfos, bindings and bindingTypes from the file; resources and nameSpaces
            // are not passed here.
            XAMLTypeLoader.LoadTypesFromXml(typeInfos, bindings, bindingTypes, path, keepExisting);
        }

        /// <inheritdoc/>
        public void LoadTypesFromXmlString(string xml, bool keepExisting = true)
        {
            // Only typeInfos is passed to the loader for an XML string.
            XAMLTypeLoader.LoadTypesFromXmlString(typeInfos, xml, keepExisting);
        }

        /// <inheritdoc/>
        public void ClearTypeInfos()
        {
            // bindings, bindingTypes and nameSpaces are kept. The static-property cache is cleared
            // because its entries were derived from the cleared types.
            typeInfos.Clear();
            resources.Clear();
            staticProperties.Clear();
        }

        /// <inheritdoc/>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <inheritdoc/>
        public void LoadNameSpaceTypesFromAssemby(string fullName)
        {
            // The namespace is stored only if the loader reports success. Calling again with a
            // name already stored throws from Dictionary.Add.
            var nameSpace = new NameSpaceInfo();
            if (XAMLTypeLoader.LoadNameSpaceTypesFromAssemby(nameSpace, fullName))
            {
                nameSpaces.Add(fullName, nameSpace);
            }
        }

        /// <summary>
        /// Initialize templates for comments, cdata and regions.
        /// </summary>
        protected virtual void InitTemplates()
        {
            // These names appear in tag lists as typed after '<'; IsTemplate supplies the text
            // that closes each one.
            templates.Add("!--");
            templates.Add("![CDATA[");
            templates.Add("#endregion");
            templates.Add("#region");
            templates.Add("?");
        }

        /// <inheritdoc/>
        protected override void LoadImages()
        {
            // Cached scaled images are cleared before the image lists are replaced.
            DisplayScaledAlphaImages.ClearCache();
            DisplayScaledImages.ClearCache();

            internalImages = LoadImageListFromStrip("DotNetImages.png");
            internalImagesHighDpi = LoadImageListFromStrip("DotNetImagesHighDpi.png");
            // The alpha strips are optional: any exception while loading them is swallowed, and
            // those fields keep their previous values.
            try
            {
                internalAlphaImages = LoadAlphaImageListFromStrip("DotNetImagesAlpha" + ImagesResourceNameSuffix + ".png");
                internalAlphaImagesHighDpi = LoadAlphaImageListFromStrip("DotNetImagesAlphaHighDpi" + ImagesResourceNameSuffix + ".png");
            }
            catch
            {
            }

            internalImages.TransparentColor = SyntaxConsts.DefaultTransparentColor;
            internalImagesHighDpi.TransparentColor = SyntaxConsts.DefaultTransparentColor;
        }

        private void UpdateNamespaces()
        {
            // For each namespace the parser declares that is not loaded yet, a load is attempted.
            // Failed loads are not recorded, so they are retried on the next request.
            if (owner != null && owner is XAMLParser)
            {
                var defineNamespaces = ((XAMLParser)owner).Namespaces;
                foreach (var nsName in defineNamespaces.Values)
                {
                    if (!nameSpaces.ContainsKey(nsName))
                    {
                        var currentNS = new NameSpaceInfo();
                        if (XAMLTypeLoader.LoadNameSpaceTypesFromAssemby(currentNS, nsName))
                        {
                            nameSpaces.Add(nsName, currentNS);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// name is the word before '.' or ':'. If it names a type, that type's static members are
        /// listed, or all its members when isInstance is set. Otherwise name is treated as a
        /// prefix, and the namespace's types and static members are listed.
        /// </summary>
        private void FillStaticProperties(XAMLListMembers list, string name, string insertText, bool isInstance)
        {
            var typeInfo = GetTypeByName(name);
            if (typeInfo != null)
            {
                foreach (var member in typeInfo.Members)
                {
                    if (member.IsStatic || isInstance)
                    {
                        CreateListMember(list, member.Name!, PropertyIndex, insertText);
                    }
                }
            }
            else
            {
                var nsInfo = GetNamespaceByName(name);
                if (nsInfo != null && nsInfo.Elements.Count > 0)
                {
                    foreach (var elem in nsInfo.Elements)
                    {
                        bool adding = elem is TypeInfo || (elem is TypeMemberInfo && ((TypeMemberInfo)elem).IsStatic);
                        if (adding)
                        {
                            CreateListMember(list, elem.Name!, elem is TypeInfo ? TypeIndex : PropertyIndex, insertText);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Like FillStaticProperties, but for attribute names: only IsStaticParam members, and only
        /// namespace types that have at least one such member.
        /// </summary>
        private void FillStaticParams(XAMLListMembers list, string name, string insertText)
        {
            var typeInfo = GetTypeByName(name);
            if (typeInfo != null)
            {
                foreach (var member in typeInfo.Members)
                {
                    if (member.IsStaticParam)
                    {
                        CreateListMember(list, member.Name!, PropertyIndex, insertText);
                    }
                }
            }
            else
            {
                var nsInfo = GetNamespaceByName(name);
                if (nsInfo != null && nsInfo.Elements.Count > 0)
                {
                    foreach (var elem in nsInfo.Elements)
                    {
                        bool adding = elem is TypeInfo
                            ? HasStaticProperty(elem.Name!)
                            : elem is TypeMemberInfo && ((TypeMemberInfo)elem).IsStaticParam;
                        if (adding)
                        {
                            CreateListMember(list, elem.Name!, elem is TypeInfo ? TypeIndex : PropertyIndex, insertText);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Lists the comma-separated Values of the attribute, dropping empty entries: "Left,,Right"
        /// gives Left and Right. A null or unknown member adds nothing.
        /// </summary>
        private void FillParamValues(XAMLListMembers list, TypeMemberInfo? member)
        {
            if (member != null && !string.IsNullOrEmpty(member.Values))
            {
                var values = member.Values.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var value in values)
                {
                    CreateListMember(list, value, EnumIndex, string.Empty);
                }
            }
        }

        /// <summary>
        /// Lists the attributes a type accepts on an instance element; a null type adds nothing.
        /// </summary>
        private void FillParams(XAMLListMembers list, TypeInfo? typeInfo, string insertText)
        {
            if (typeInfo != null)
            {
                foreach (var member in typeInfo.Members)
                {
                    if (member.IsInstanceParam)
                    {
                        CreateListMember(list, member.Name!, PropertyIndex, insertText);
                    }
                }
            }
        }

        private void FillTemplates(XAMLListMembers list)
        {
            foreach (var template in templates)
            {
                var listMember = new XAMLListMember(list, false)
                {
                    Name = template,
                    ImageIndex = TemplateIndex,
                    InsertText = string.Empty,
                };
                list.Add(listMember);
            }

            // Each list is new, so this handler is attached once per list that offers templates.
            list.ClosePopup += DoClosePopup;
        }

        private void DoClosePopup(object? sender, ClosingEventArgs e)
        {
            // Only an accepted choice is rewritten.
            if (!e.Accepted)
            {
                return;
            }

            string text = e.Text;
            if (IsTemplate(ref text, out var suffix))
            {
                // The caret marker goes between the template and its closing text. For example,
                // "!--" becomes "!--" + caret + "-->", and "#region" becomes "!--#region" + caret
                // + "-->".
                e.Text = string.Format("{0}{1}{2}", text, SyntaxConsts.DefaultCaretSymbol, suffix);
            }
        }

        private bool IsTemplate(ref string text, out string suffix)
        {
            suffix = string.Empty;
            // Membership is checked before the switch may rewrite text. The switch sets a suffix
            // for the known names even when they are absent from templates.
            var result = templates.Contains(text);
            switch (text)
            {
                case "!--":
                    suffix = "-->";
                    break;
                case "![CDATA[":
                    suffix = "]]>";
                    break;
                case "#region":
                case "#endregion":
                    text = "!--" + text;
                    suffix = "-->";
                    break;
                case "?":
                    suffix = "?>";
                    break;
            }

            return result;
        }

        /// <summary>
        /// Lists every type, then resources whose ParentName contains localName exactly: ParentName
        /// "Grid,StackPanel" with localName "Grid" matches. It then lists, for each loaded
        /// namespace, the first prefix declared for it.
        /// </summary>
        private void FillTypes(XAMLListMembers list, string localName, string insertText)
        {
            foreach (var info in typeInfos.Values)
            {
                CreateListMember(list, info.Name!, TypeIndex, insertText);
            }

            foreach (var info in resources.Values)
            {
                if (!string.IsNullOrEmpty(info.ParentName))
                {
                    var parents = info.ParentName.Split(new string[] { "," }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (var parent in parents)
                    {
                        if (string.Compare(parent, localName) == 0)
                        {
                            CreateListMember(list, info.Name!, TypeIndex, insertText);
                        }
                    }
                }
            }

            if (owner != null && owner is XAMLParser)
            {
                var defineNamespaces = ((XAMLParser)owner).Namespaces;
                foreach (var fullName in nameSpaces.Keys)
                {
                    var name = defineNamespaces.FirstOrDefault(x => x.Value == fullName).Key;
                    if (!string.IsNullOrEmpty(name))
                    {
                        CreateListMember(list, name, NamespaceIndex, insertText);
                    }
                }
            }
        }

        /// <summary>
        /// Attribute roots for qualified names: types that have static attributes, plus declared
        /// prefixes of loaded namespaces. All use NamespaceIndex and insert no extra text.
        /// </summary>
        private void FillParamBases(XAMLListMembers list)
        {
            foreach (var typeName in typeInfos.Keys)
            {
                if (HasStaticProperty(typeName))
                {
                    CreateListMember(list, typeName, NamespaceIndex, string.Empty);
                }
            }

            if (owner != null && owner is XAMLParser)
            {
                var defineNamespaces = ((XAMLParser)owner).Namespaces;
                foreach (var fullName in nameSpaces.Keys)
                {
                    var name = defineNamespaces.FirstOrDefault(x => x.Value == fullName).Key;
                    if (!string.IsNullOrEmpty(name))
                    {
                        CreateListMember(list, name, NamespaceIndex, string.Empty);
                    }
                }
            }
        }

        private void CreateListMember(XAMLListMembers list, string name, int imageIndex, string insertText)
        {
            // Every occurrence of "Extension" is removed from names ending with it, so
            // "StaticResourceExtension" is shown as "StaticResource". An insertText of "<" goes
            // before the name; any other insertText goes after it.
            string memberName = name.EndsWith("Extension") ? name.Replace("Extension", string.Empty) : name;
            list.Add(new XAMLListMember(list, false)
            {
                Name = memberName,
                ImageIndex = imageIndex,
                InsertText = insertText == "<" ?
                insertText + memberName : memberName + insertText,
            });
        }

        private bool CheckBindingType(string? bindingSource, string? typeName)
        {
            if (!string.IsNullOrEmpty(bindingSource))
            {
                if (!string.IsNullOrEmpty(typeName))
                {
                    var paramType = Type.GetType(typeName);
                    var sourceType = Type.GetType(bindingSource);

                    if (paramType != null && sourceType != null)
                    {
                        return paramType.IsAssignableFrom(sourceType);
                    }
                }
                else
                {
                    return true;
                }
            }

            return false;
        }

        private bool HasStaticProperty(string name)
        {
            bool result = false;
            // A cached answer is returned first. Otherwise the result is true when any member is
            // IsStaticParam, and it is cached under the type's Name. Unknown names return false
            // without being cached.
            if (staticProperties.TryGetValue(name, out result))
            {
                return result;
            }

            if (typeInfos.TryGetValue(name, out var typeInfo))
            {
                foreach (var member in typeInfo.Members)
                {
                    if (member.IsStaticParam)
                    {
                        result = true;
                        break;
                    }
                }

                staticProperties.Add(typeInfo.Name!, result);

                return result;
            }

            return false;
        }

        /// <summary>
        /// Looks in typeInfos, then resources, then a "prefix:Name" form. For "local:MyControl" the
        /// prefix is "local", the short name is "MyControl", and the element with that name is
        /// searched in the namespace mapped to local. A name without a colon ends the search with
        /// null.
        /// </summary>
        private TypeInfo? GetTypeByName(string name)
        {
            TypeInfo? result = null;

            if (typeInfos.TryGetValue(name, out result))
            {
                return result;
            }

            if (resources.TryGetValue(name, out result))
            {
                return result;
            }

            string? nsName = CheckNamespaceName(name);
            if (!string.IsNullOrEmpty(nsName))
            {
                string shortName = name.Length > nsName.Length ? name.Substring(nsName.Length + 1) : string.Empty;
                var nsInfo = GetNamespaceByName(nsName);
                if (nsInfo != null && !string.IsNullOrEmpty(shortName))
                {
                    foreach (var elem in nsInfo.Elements)
                    {
                        if (string.Compare(elem.Name, shortName) == 0)
                        {
                            return elem as TypeInfo;
                        }
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Maps a prefix to its full namespace name through the parser, then to the loaded
        /// namespace. Returns null when the owner is not an XAMLParser or the prefix or namespace
        /// is unknown.
        /// </summary>
        private NameSpaceInfo? GetNamespaceByName(string name)
        {
            NameSpaceInfo? result = null;

            if (owner != null && owner is XAMLParser)
            {
                var defineNamespaces = ((XAMLParser)owner).Namespaces;
                if (defineNamespaces.TryGetValue(name, out string? asmName))
                {
                    nameSpaces.TryGetValue(asmName!, out result);
                }
            }

            return result;
        }

        private TypeMemberInfo? FindParam(TypeInfo? typeInfo, string paramName)
        {
            // Linear, case-sensitive search by name. typeInfo must be non-null because it is
            // dereferenced; both callers check it first.
            foreach (var member in typeInfo!.Members)
            {
                if (string.Compare(member.Name, paramName) == 0)
                {
                    return member;
                }
            }

            return null;
        }

        /// <summary>
        /// The attribute's declared type comes from the element's type entry. With no binding name
        /// typed, the list holds binding names whose type list contains that type, or every binding
        /// name when the type is unknown, plus those listing only System.Object. With a binding
        /// name typed, it holds that binding's properties.
        /// </summary>
        private IListMembers FillBindingMembers(ISyntaxNode node, string paramName, string bindingName, bool insertName, bool insertValue)
        {
            var list = new XAMLListMembers();
            var typeInfo = GetTypeByName(node.Name);
            string? typeName = string.Empty;
            if (typeInfo != null)
            {
                var param = FindParam(typeInfo, paramName);
                typeName = param?.TypeName;
                if (param != null)
                {
                    IList<string>? values;
                    if (string.IsNullOrEmpty(bindingName))
                    {
                        foreach (var key in bindings.Keys)
                        {
                            if (bindings.TryGetValue(key, out values))
                            {
                                if (string.IsNullOrEmpty(typeName) || values.Contains(typeName)
                                    || (values.Count == 1 && string.Compare(values[0], "System.Object") == 0))
                                {
                                    var name = CheckNamespaceName(key);
                                    CreateListMember(
                                        list,
                                        name!,
                                        NamespaceIndex,
                                        insertName ? SyntaxConsts.DefaultCaretSymbol + "}" : string.Empty);
                                }
                            }
                        }
                    }
                    else
                    {
                        if (bindingTypes.TryGetValue(bindingName, out values))
                        {
                            foreach (var value in values)
                            {
                                CreateListMember(list, value, PropertyIndex, insertValue ? "=" : string.Empty);
                            }
                        }
                    }
                }
            }

            // Images are attached even when the list is empty.
            list.Images = ScaledImages;
            list.AlphaImages = ScaledAlphaImages;
            return list;
        }

        /// <summary>
        /// Splits at the first ':' and keeps the part before it. If a declared prefix maps to the
        /// part after, the result is "prefix:before". For "a:b" with prefix p mapped to "b" the
        /// result is "p:a"; otherwise it is "a". Text without a colon is returned unchanged.
        /// </summary>
        private string? CheckNamespaceName(string typeName)
        {
            string? name = typeName;
            int index = name.IndexOf(':');

            if (index >= 0)
            {
                string shortName = name.Substring(0, index);
                string nspaseName = name.Substring(index + 1);
                name = shortName;
                if (owner != null && owner is XAMLParser)
                {
                    var defineNamespaces = ((XAMLParser)owner).Namespaces;
                    var defKey = defineNamespaces.FirstOrDefault(x => x.Value == nspaseName).Key;
                    if (!string.IsNullOrEmpty(defKey))
                    {
                        name = string.Format("{0}:{1}", defKey, shortName);
                    }
                }
            }

            return name;
        }

        /// <summary>
        /// Value list for a named attribute of the element's type; the list is empty when the type
        /// or attribute is unknown.
        /// </summary>
        private IListMembers FillMembers(ISyntaxNode node, string paramName)
        {
            var list = new XAMLListMembers();

            var typeInfo = GetTypeByName(node.Name);
            if (typeInfo != null)
            {
                TypeMemberInfo? param = FindParam(typeInfo, paramName);
                FillParamValues(list, param);
            }

            list.Images = ScaledImages;
            list.AlphaImages = ScaledAlphaImages;
            return list;
        }

        private IListMembers FillMembers(CodeCompletionType completionType, ISyntaxNode node, bool completeParams, string baseName, bool isQualified, string insertText)
        {
            // localName is the part of the parent's name after its last '.', for example
            // "Resources" from "Grid.Resources". closingNode is true when the parent's name equals
            // the first dotted segment of node's name, as for a Grid.Row node under Grid.
            string localName = string.Empty;
            bool closingNode = false;
            var scopeNode = node.Parent;
            if (scopeNode != null)
            {
                var index = scopeNode.Name.LastIndexOf(".");
                if (index >= 0)
                {
                    localName = scopeNode.Name.Substring(index + 1);
                }

                string startName = node.Name.Split('.').First();
                closingNode = string.Compare(scopeNode.Name, startName) == 0;
            }

            var list = new XAMLListMembers();

            // In whitespace the enclosing node is used. Any node other than an open tag or
            // whitespace rules out attribute names.
            switch (node.NodeType)
            {
                case (int)XmlLexerToken.OpenTag:
                    break;
                case (int)XmlLexerToken.WhiteSpace:
                    node = node.Parent!;
                    break;
                default:
                    completeParams = false;
                    break;
            }

            // The four cases are: qualified attribute names, plain attribute names plus qualified
            // roots, qualified members, and templates plus tag names.
            if (completeParams)
            {
                if (isQualified && !string.IsNullOrEmpty(baseName))
                {
                    FillStaticParams(list, baseName, insertText);
                }
                else
                {
                    var typeInfo = GetTypeByName(node.Name);
                    FillParams(list, typeInfo, insertText);
                    FillParamBases(list);
                }
            }
            else
            {
                if (isQualified && !string.IsNullOrEmpty(baseName))
                {
                    FillStaticProperties(list, baseName, insertText, closingNode);
                }
                else
                {
                    FillTemplates(list);
                    FillTypes(list, localName, insertText);
                }
            }

            list.Images = ScaledImages;
            list.AlphaImages = ScaledAlphaImages;

            return list;
        }

        /// <summary>
        /// Walks up the Parent chain to the first OpenTag node; returns null if none is found.
        /// </summary>
        private ISyntaxNode? FindOpenTagNode(ISyntaxNode node)
        {
            ISyntaxNode? result = node;
            while (result != null)
            {
                if (result.NodeType == (int)XmlLexerToken.OpenTag)
                {
                    break;
                }

                result = result.Parent;
            }

            return result;
        }

        /// <summary>
        /// Decides from the text before the caret whether completion applies, and which kind. It
        /// may adjust word, x, completeParams and isQualified. x ends on the character where the
        /// backward scan stopped.
        /// </summary>
        private bool NeedCodeCompletion(ISyntaxNode node, ref string word, string text, ref int x, int y, bool incomplete, ref bool completeParams, ref bool isQualified, bool isBinding)
        {
            bool result = false;
            string code = text.Substring(0, x);
            int lastCloseTag = 0;

            // The caret is on the element's own name: after a complete name, attributes are
            // offered next.
            if (string.Compare(word, node.Name) == 0)
            {
                completeParams = !incomplete;
                return true;
            }

            // Only the text after the last '>' belongs to the current tag, so the scan stops
            // there.
            if (code.Contains('>'))
            {
                lastCloseTag = code.LastIndexOf('>');
                code = code.Substring(lastCloseTag);
            }

            if (!isBinding && !incomplete)
            {
                // Right after '=' or an opening quote, with no word under the caret, no list is
                // shown.
                if (code.EndsWith("\"") || code.EndsWith("="))
                {
                    return false;
                }
            }

            // Scanning starts at the last valid index. The lower bound is the last '>'; if the
            // node starts on this line, it is the later of that and the node's start column.
            x = Math.Min(x, text.Length - 1);
            lastCloseTag = node.Range.StartPoint.Y < y ? lastCloseTag : Math.Max(node.Range.StartPoint.X, lastCloseTag);
            while (x >= lastCloseTag)
            {
                char ch = text[x];
                switch (ch)
                {
                    case '<':
                        completeParams = false;
                        return true;
                    case '.':
                    case ':':
                        // After '.' or ':', attribute names apply only past the end of the
                        // element's name in the text. word becomes the word before the separator,
                        // for example "Grid" in "Grid.".
                        var nodeNameEnd = StringUtils.GetNodeNameEndPosition(node.Name, node.Position.X, text);
                        completeParams = x > nodeNameEnd;
                        isQualified = true;
                        if (GetWord(text, x - 1, out var wordBegin, out var wordEnd))
                        {
                            word = text.Substring(wordBegin, wordEnd - wordBegin + 1);
                        }

                        return true;
                    case '"':
                        // Inside a binding, a quote or whitespace means the word before it, past
                        // any spaces, qualifies the list. Outside a binding it means attribute
                        // names.
                        if (isBinding)
                        {
                            word = string.Empty;

                            while (x > 0 && StringUtils.IsWhitespace(text[x - 1]))
                            {
                                x--;
                            }

                            completeParams = false;
                            isQualified = true;
                            if (GetWord(text, x - 1, out wordBegin, out wordEnd))
                            {
                                word = text.Substring(wordBegin, wordEnd - wordBegin + 1);
                            }
                        }
                        else
                        {
                            completeParams = true;
                        }

                        return true;
                    case '{':
                        if (isBinding)
                        {
                            word = string.Empty;
                        }

                        completeParams = true;
                        return true;
                    case '=':
                        return false;
                }

                // Example: "<Grid Wi" with x 7 scans back over 'i' and 'W' and stops on the space
                // at 5. Outside a binding that selects attribute names.
                if (StringUtils.IsWhitespace(ch))
                {
                    if (isBinding)
                    {
                        while (x > 0 && StringUtils.IsWhitespace(text[x - 1]))
                        {
                            x--;
                        }

                        completeParams = false;
                        isQualified = true;
                        if (GetWord(text, x - 1, out var wordBegin, out var wordEnd))
                        {
                            word = text.Substring(wordBegin, wordEnd - wordBegin + 1);
                        }
                    }
                    else
                    {
                        completeParams = true;
                    }

                    return true;
                }

                x--;
            }

            // No trigger was found back to the lower bound.
            return result;
        }

        private ImageList? LoadImageListFromStrip(string resourceName)
        {
            // The resource name is built from this class's namespace plus ".Images." plus the file
            // name.
            return ImageListHelper.FastLoadImageListFromStrip(typeof(XAMLRepository).Assembly, typeof(XAMLRepository).Namespace + ".Images." + resourceName);
        }

        private AlphaImageList LoadAlphaImageListFromStrip(string resourceName)
        {
            return AlphaImageListHelper.FastLoadImageListFromStrip(typeof(XAMLRepository).Assembly, typeof(XAMLRepository).Namespace + ".Images." + resourceName);
        }

        private bool GetWord(string s, int pos, out int left, out int right)
        {
            return StringUtils.GetWord(s, pos, out left, out right, owner?.Delimiters);
        }

        private bool IsDelimiter(char ch)
        {
            return StringUtils.IsDelimiter(ch, owner?.Delimiters);
        }

        /// <summary>
        /// Param and WhiteSpace nodes count as attribute areas. For an OpenTag, the caret must be
        /// on a later line than the tag name, or past its end on the same line. With the name at
        /// column 1 and the name Grid, the caret column must be above 5.
        /// </summary>
        private bool IsPosInsideParams(ISyntaxNode? node, Point position)
        {
            if (node == null)
            {
                return false;
            }

            switch (node.NodeType)
            {
                case (int)XmlLexerToken.Param:
                case (int)XmlLexerToken.WhiteSpace:
                    return true;
                case (int)XmlLexerToken.Content:
                case (int)XmlLexerToken.TagName:
                    return false;
                case (int)XmlLexerToken.OpenTag:
                    var paramValue = node.FindAttribute(XmlLexerToken.TagName.ToString());
                    if (paramValue != null)
                    {
                        if (position.Y > paramValue.Position.Y)
                        {
                            return true;
                        }

                        if (position.Y == paramValue.Position.Y)
                        {
                            return position.X > (paramValue.Position.X + node.Name.Length);
                        }
                    }

                    return false;
                default:
                    return false;
            }
        }

        /// <summary>
        /// True only for a Param node with an attribute child. The caret must be past the value's
        /// start column and either not past its end column or on an earlier line than the value's
        /// end.
        /// </summary>
        private bool IsInsideParamValue(ISyntaxNode node, Point position, ref string paramName, out IRange paramRange)
        {
            bool result = false;
            paramRange = null!;
            if (node.NodeType == (int)XmlLexerToken.Param)
            {
                var paramValue = node.FindAttribute(XmlNodeType.Attribute.ToString());
                if (paramValue != null)
                {
                    paramRange = paramValue.Range;
                    result = position.X > paramValue.Position.X && (position.X <= paramRange.EndPoint.X || position.Y < paramRange.EndPoint.Y);
                }
            }

            paramName = result ? node.Name : string.Empty;
            return result;
        }

        internal class StringUtils
        {
            /// <summary>
            /// Finds literal occurrences of name and adds name.Length to the first at or after pos.
            /// Example: "Grid" in "&lt;Grid.Row" with pos 1 gives 5. With no such occurrence
            /// FirstOrDefault yields 0, so the result is name.Length.
            /// </summary>
            public static int GetNodeNameEndPosition(string name, int pos, string text)
            {
                var allNodes = GetAllIndexes(text, name).ToList();
                return allNodes.Where(x => x >= pos).FirstOrDefault() + name.Length;
            }

            public static bool IsWhitespace(char ch)
            {
                // Space, tab and the wide space character shown count as whitespace.
                return ch == ' ' || ch == '\t' || ch == '　';
            }

            public static bool IsWhitespace(string s, int pos)
            {
                return IsWhitespace(s[pos]);
            }

            public static bool IsDelimiter(char ch, char[]? delimiters)
            {
                // Every character up to ' ' counts as a delimiter, plus any in delimiters; a null
                // array adds none.
                return ch <= ' ' || (delimiters != null && delimiters.Contains(ch));
            }

            /// <summary>
            /// Returns the run around pos of the same class: whitespace, non-whitespace delimiters,
            /// or word characters. At the end of the string, or on a delimiter or whitespace, it
            /// first steps back one. Example: "ab cd" with pos 2 steps back to 'b' and gives left 0
            /// and right 1. It returns false for an empty string, pos past the end, or a step back
            /// below 0.
            /// </summary>
            public static bool GetWord(string s, int pos, out int left, out int right, char[]? delimiters)
            {
                int len = s.Length;
                left = 0;
                right = 0;
                if (s != string.Empty && pos <= len)
                {
                    if (pos == len)
                    {
                        pos--;
                    }

                    if (IsDelimiter(s[pos], delimiters) || IsWhitespace(s, pos))
                    {
                        pos--;
                    }

                    if (pos < 0)
                    {
                        return false;
                    }

                    if (IsWhitespace(s, pos))
                    {
                        left = pos;
                        while (left > 0 && IsWhitespace(s, left - 1))
                        {
                            left--;
                        }

                        right = pos;
                        while (right < (len - 1) && IsWhitespace(s, right + 1))
                        {
                            right++;
                        }
                    }
                    else if (IsDelimiter(s[pos], delimiters))
                    {
                        left = pos;
                        while (left > 0 && (IsDelimiter(s[left - 1], delimiters) && !IsWhitespace(s, left - 1)))
                        {
                            left--;
                        }

                        right = pos;
                        while (right < (len - 1) && (IsDelimiter(s[right + 1], delimiters) && !IsWhitespace(s, right + 1)))
                        {
                            right++;
                        }
                    }
                    else
                    {
                        left = pos;
                        while (left > 0 && !IsDelimiter(s[left - 1], delimiters))
                        {
                            left--;
                        }

                        right = pos;
                        while (right < (len - 1) && !IsDelimiter(s[right + 1], delimiters))
                        {
                            right++;
                        }
                    }

                    return true;
                }

                return false;
            }

            private static IEnumerable<int> GetAllIndexes(string source, string matchString)
            {
                // The name is escaped so it matches literally. Regex.Matches returns
                // non-overlapping matches from left to right.
                matchString = System.Text.RegularExpressions.Regex.Escape(matchString);
                foreach (System.Text.RegularExpressions.Match match in System.Text.RegularExpressions.Regex.Matches(source, matchString))
                {
                    yield return match.Index;
                }
            }
        }
    }
}
