// Stand-in for the editor core's Veldevik.Syntax.CodeCompletion namespace: completion arguments, list members, hints.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Veldevik.Common;

namespace Veldevik.Syntax
{
    /// <summary>
    /// What a completion request asks for. Parsers name the same request in their own words; such names are
    /// aliases of one value, so the repository that serves the parser sees the value it handles.
    /// </summary>
    public enum CodeCompletionType
    {
        None,
        ListMembers,
        ParameterInfo,
        QuickInfo,
        InfoAndParameterInfo,
        AutoComplete,
        Member,
        Name,
        Markup,
        Params,
        Snippet,
        Snippets,
        WordList,
        Brace,
        BraceAndPairSymbol,
        CompleteBrace,
        CompleteOpenTag,
        CompleteTag,
        CompleteTagEndIndent,
        CodeFixes,
        CodeFixesAndRefactors,
        CodeRefactor,
        Comment,
        CustomMembers,
        DotName,
        GenericName,
        HintMethod,
        InsertEntry,
        Instance,
        InstanceMembers,
        NamespaceMembers,
        Param,
        ParamInfo,
        QuotationMark,
        ReturnEntries,
        SpecialMembers,
        Structure,
        Tips,
        Variable,
        XmlComment,

        // Roslyn parsers' words for the requests their repositories handle.
        TypedMembers = DotName,
        UntypedMembers = Name,
        LocalsName = CustomMembers,
        Type = NamespaceMembers,
        Parameters = Param,
        XmlDoc = XmlComment,
        GenericTypeDeclaration = InstanceMembers,
        MemberAccess = DotName,
        CaretAcessEdit = BraceAndPairSymbol,
        ExecCommand = BraceAndPairSymbol,
        CompleteArgsAndParameters = BraceAndPairSymbol,
        ExecCommandAndParameters = ParamInfo,
        MethodParameter = SpecialMembers,
        DocumentationComment = XmlComment,
        ForceCodeCompletion = Name,
        ShowCommonCode = Name,
        ShowListOfParameters = Param,
        ShowMembersPublicOnly = DotName,
        ShowCommonStrings = Brace,
        ExtendParentheses = Brace,
        Documentation = Comment,

        // The editor asks for the declaration at the caret as quick info.
        Declaration = QuickInfo,

        // The XML parsers' words: a typed '>' completes the tag, '<' '.' ':' an element name, a space an attribute.
        Symbols = CompleteTag,
        Ident = CompleteOpenTag,
        Space = CompleteTagEndIndent,
    }
}

namespace Veldevik.Syntax.CodeCompletion
{
    public enum MemberImageIndex
    {
        None = -1,
        Class = 0,
        Constant,
        Delegate,
        Enum,
        Event,
        Field,
        Interface,
        Method,
        MethodExtension,
        Module,
        Namespace,
        Opeartor,
        Property,
        Struct,
        Keyword,
        Local,
        Parameter,
        Snippet,
        Assembly,
        Reference,
    }

    public enum ItemFocusMode
    {
        None,
        Focused,
        AutomaticSelect,
        AutomaticSuggestion,
        OnlyIfMatched,
    }

    public enum NetNodeType
    {
        None = 0,
        NamespaceDeclaration = 1,
        ClassDeclaration,
        StructDeclaration,
        InterfaceDeclaration,
        EnumDeclaration,
        MethodDeclaration,
        ConstructorDeclaration,
        PropertyDeclaration,
        EventDeclaration,
        VariableDeclaration,
        IntegerType,
        BooleanType,
    }

    /// <summary>The data a completion pop-up, hint or tip shows.</summary>
    public interface ICodeCompletionProvider : IEnumerable
    {
        int Count { get; }
        object this[int index] { get; }
        int SelIndex { get; set; }
        object SelectedItem { get; }
        char InvokeChar { get; set; }
        ImageList Images { get; set; }
        AlphaImageList AlphaImages { get; set; }
        string GetDescription(int index);
        event ClosingEventHandler ClosePopup;
        void OnClosePopup(ClosingEventArgs e);
    }

    public delegate void ClosingEventHandler(object sender, ClosingEventArgs e);

    public class ClosingEventArgs : EventArgs
    {
        public ClosingEventArgs() { }

        public ClosingEventArgs(bool accepted, char keyChar)
        {
            Accepted = accepted;
            KeyChar = keyChar;
        }

        public bool Accepted { get; set; }
        public char KeyChar { get; set; }
        public bool Handled { get; set; }
        public int SelIndex { get; set; }
        public Keys KeyData { get; set; }
        public ICodeCompletionProvider Provider { get; set; }
        public string Text { get; set; }
        public Point InsertPosition { get; set; }
        public bool UseTextAndInsertText { get; set; }
        public bool NeedSmartFormat { get; set; }
    }

    /// <summary>What a parser needs to start a completion at a position, and what it hands back.</summary>
    public class CodeCompletionArgs : EventArgs
    {
        public CodeCompletionArgs() { }

        public void Init()
        {
            Init(CodeCompletionType.None, Point.Empty);
        }

        public void Init(CodeCompletionType completionType, Point position)
        {
            CompletionType = completionType;
            StartPosition = position;
            EndPosition = position;
            DisplayPosition = position;
            Provider = null;
            NeedShow = false;
            Handled = false;
            ToolTip = false;
            KeyChar = '\0';
            SelIndex = -1;
            Interval = 0;
            CompletionName = null;
        }

        public CodeCompletionType CompletionType { get; set; }
        public ICodeCompletionProvider Provider { get; set; }
        public Point StartPosition { get; set; }
        public Point EndPosition { get; set; }
        public Point DisplayPosition { get; set; }
        public char KeyChar { get; set; }
        public int SelIndex { get; set; } = -1;
        public string CompletionName { get; set; }
        public bool NeedShow { get; set; }
        public bool NeedReparse { get; set; }
        public bool NeedSmartIndent { get; set; }
        public bool NeedSmartFormat { get; set; }
        public bool ToolTip { get; set; }
        public int Interval { get; set; }
        public bool Notify { get; set; }
        public bool AllowAsync { get; set; }
        public bool AllowMultipleDocuments { get; set; }
        public bool Handled { get; set; }
        public bool Button { get; set; }
        public object CustomData { get; set; }
    }

    public class CodeCompletionCategory
    {
        public CodeCompletionCategory(string categoryName, string categoryDisplayName, int ordinalInParent = 0)
        {
            CategoryName = categoryName;
            CategoryDisplayName = categoryDisplayName;
            OrdinalInParent = ordinalInParent;
        }

        public CodeCompletionCategory(string id, string categoryName, string categoryDisplayName, int ordinalInParent)
            : this(categoryName, categoryDisplayName, ordinalInParent)
        {
            Id = id;
        }

        public string Id { get; set; }
        public string CategoryName { get; set; }
        public string CategoryDisplayName { get; set; }
        public int OrdinalInParent { get; set; }

        public override string ToString() => CategoryDisplayName;
    }

    /// <summary>A list of completion candidates; the base of every list a parser fills.</summary>
    public interface IListMembers : ICodeCompletionProvider
    {
        IListMember Add();
        IListMember AddMember(IListMember member);
        IListMember Add(IListMember member);
        void Clear();
        bool ShowDescriptions { get; set; }
        bool ShowParams { get; set; }
        bool ShowQualifiers { get; set; }
        bool ShowResults { get; set; }
        bool UseHtmlFormatting { get; set; }
        bool NeedSort { get; }
        ImageList ImagesHighDpi { get; set; }
        AlphaImageList AlphaImagesHighDpi { get; set; }
        ItemFocusMode FocusMode { get; set; }
    }

    public interface IListMember
    {
        string Name { get; set; }
        string DisplayText { get; set; }
        string Description { get; set; }
        string InsertText { get; set; }
        string Qualifier { get; set; }
        string DataType { get; set; }
        ParameterMembers Parameters { get; set; }
        int ImageIndex { get; set; }
        int CurrentParamIndex { get; set; }
        CodeCompletionCategory Category { get; set; }
        ListMemberAttributes Attributes { get; set; }
        IListMembers Owner { get; }
        object Tag { get; set; }
    }

    [Flags]
    public enum ListMemberAttributes
    {
        None = 0,
        DiscardDescription = 1,
    }

    public class ListMember : IListMember
    {
        public ListMember() { }

        public ListMember(IListMembers owner)
        {
            Owner = owner;
        }

        public virtual string Name { get; set; }
        public virtual string DisplayText { get; set; }
        public virtual string Description { get; set; }
        public virtual string InsertText { get; set; }
        public virtual string Qualifier { get; set; }
        public virtual string DataType { get; set; }
        public virtual ParameterMembers Parameters { get; set; }
        public virtual int ImageIndex { get; set; } = -1;
        public virtual int CurrentParamIndex { get; set; } = -1;
        public virtual CodeCompletionCategory Category { get; set; }
        public virtual ListMemberAttributes Attributes { get; set; }
        public IListMembers Owner { get; set; }
        public object Tag { get; set; }
        /// <summary>Joins the non-empty parts with single spaces.</summary>
        protected static string JoinWithSpace(params string[] parts) => string.Join(" ", parts.Where(p => !string.IsNullOrEmpty(p)));

        public virtual string GetParamText(bool useFormatting) => Parameters == null ? string.Empty : string.Join(", ", Parameters.Select(p => p.Name));

        public override string ToString() => DisplayText ?? Name;
    }

    public class ListMembers : IListMembers
    {
        private readonly List<IListMember> items = new List<IListMember>();

        public ListMembers() { }

        public virtual int Count => items.Count;
        public object this[int index] => items[index];
        public int SelIndex { get; set; } = -1;
        public object SelectedItem => SelIndex >= 0 && SelIndex < Count ? this[SelIndex] : null;
        public char InvokeChar { get; set; }
        public ImageList Images { get; set; }
        public ImageList ImagesHighDpi { get; set; }
        public AlphaImageList AlphaImages { get; set; }
        public AlphaImageList AlphaImagesHighDpi { get; set; }
        public bool ShowDescriptions { get; set; } = true;
        public bool ShowParams { get; set; } = true;
        public bool ShowQualifiers { get; set; }
        public bool ShowResults { get; set; } = true;
        public bool UseHtmlFormatting { get; set; }
        public ItemFocusMode FocusMode { get; set; }
        public virtual bool NeedSort => true;

        public event ClosingEventHandler ClosePopup;

        public virtual void OnClosePopup(ClosingEventArgs e) => ClosePopup?.Invoke(this, e);

        protected virtual IListMember CreateListMember() => new ListMember(this);

        public IListMember Add() => AddMember(CreateListMember());

        public IListMember Add(string name, int imageIndex)
        {
            var member = CreateListMember();
            member.Name = name;
            member.ImageIndex = imageIndex;
            return AddMember(member);
        }

        public IListMember AddMember(IListMember member)
        {
            if (member is ListMember lm && lm.Owner == null) lm.Owner = this;
            items.Add(member);
            return member;
        }

        /// <summary>Creates a member of this list's kind without adding it.</summary>
        public virtual IListMember AddListMember() => CreateListMember();

        public IListMember Add(IListMember member) => AddMember(member);

        public void Clear() => items.Clear();

        public void Sort() => items.Sort((a, b) => string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase));

        public bool Contains(string name) => items.Any(i => i.Name == name);

        public virtual string GetDescription(int index) => index >= 0 && index < items.Count ? items[index].Description : null;

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public interface IQuickInfo : ICodeCompletionProvider
    {
        string Text { get; set; }
        string Symbol { get; set; }
        int ImageIndex { get; set; }
    }

    /// <summary>A hint of one text (the symbol under the mouse or caret).</summary>
    public class QuickInfo : ListMembers, IQuickInfo
    {
        public QuickInfo() { }

        public QuickInfo(int imageIndex)
        {
            ImageIndex = imageIndex;
        }

        public string Text { get; set; }
        public string Symbol { get; set; }
        public int ImageIndex { get; set; } = -1;
        public bool CanEvaluateSymbol { get; set; }

        public override int Count => string.IsNullOrEmpty(Text) ? base.Count : Math.Max(1, base.Count);

        public override string GetDescription(int index) => Text;
    }

    /// <summary>Item of a quick-info hint, as the editor's hint window holds it.</summary>
    public class QuickInfoItem : ListMember
    {
    }

    public class ParameterInfo : ListMembers
    {
    }

    public interface IParameterMember
    {
        string Name { get; set; }
        string Description { get; set; }
        string DataType { get; set; }
        string Text { get; set; }
    }

    public class ParameterMember : IParameterMember
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string DataType { get; set; }
        public string Text { get; set; }
    }

    /// <summary>The parameters of a member, in order.</summary>
    public class ParameterMembers : List<IParameterMember>
    {
        public IParameterMember AddParameterMember()
        {
            var member = new ParameterMember();
            Add(member);
            return member;
        }
    }

    /// <summary>A comment template offered at a comment start.</summary>
    public class CommentInfo : ListMembers
    {
        public string Text { get; set; }

        public override int Count => string.IsNullOrEmpty(Text) ? 0 : 1;

        public override string GetDescription(int index) => Text;
    }

    public class BraceInfo : ListMembers
    {
        public string Brace { get; set; }

        public override int Count => string.IsNullOrEmpty(Brace) ? 0 : 1;

        public override string GetDescription(int index) => Brace;
    }

    /// <summary>Node types of the XML parsers' trees: an element is its open tag, text is content.</summary>
    public enum XmlNodeType
    {
        Node = Parsers.XmlLexerToken.OpenTag,
        Attribute = Parsers.XmlLexerToken.AttrName,
        Data = Parsers.XmlLexerToken.Content,
    }

    /// <summary>Copies of a repository's images scaled to the display, made once per size.</summary>
    public class ScaledImageCache
    {
        private readonly Dictionary<int, List<Image>> cache = new Dictionary<int, List<Image>>();

        /// <summary>The images at size by size pixels (the originals when they have that size).</summary>
        public IList<Image> Get(IList<Image> images, Size imageSize, int size)
        {
            if (images == null || imageSize.Width == size) return images;
            if (!cache.TryGetValue(size, out var scaled))
            {
                scaled = images.Select(i => (Image)new Bitmap(i, size, size)).ToList();
                cache[size] = scaled;
            }
            return scaled;
        }

        public void ClearCache()
        {
            foreach (var image in cache.Values.SelectMany(x => x)) image.Dispose();
            cache.Clear();
        }
    }

    public interface ICodeCompletionRepository : IDisposable
    {
        void CodeCompletion(string text, StringItemInfo[] textData, Point position, CodeCompletionArgs e);
        ImageList Images { get; }
        AlphaImageList AlphaImages { get; }
    }

    /// <summary>The base of the classes that turn a parse into completion lists.</summary>
    public class CodeCompletionRepository : ICodeCompletionRepository
    {
        public CodeCompletionRepository(bool caseSensitive, ISyntaxTree syntaxTree)
        {
            CaseSensitive = caseSensitive;
            SyntaxTree = syntaxTree;
        }

        public bool CaseSensitive { get; set; }
        public ISyntaxTree SyntaxTree { get; set; }
        public virtual ImageList Images => null;
        public virtual ImageList ImagesHighDpi => Images;
        public virtual AlphaImageList AlphaImages => null;
        public virtual AlphaImageList AlphaImagesHighDpi => AlphaImages;
        protected virtual string ImagesResourceNameSuffix => string.Empty;

        protected ScaledImageCache DisplayScaledImages { get; } = new ScaledImageCache();
        protected ScaledImageCache DisplayScaledAlphaImages { get; } = new ScaledImageCache();

        /// <summary>When a member is accepted, hands its insert text (or name) to the editor.</summary>
        protected virtual void Members_ClosePopup(object sender, ClosingEventArgs e)
        {
            if (!e.Accepted || !(sender is ICodeCompletionProvider provider) || !(provider.SelectedItem is IListMember member)) return;
            e.Text = string.IsNullOrEmpty(member.InsertText) ? member.Name : member.InsertText;
        }

        /// <summary>The images for the display: the high-DPI set on a scaled display when there is one, else scaled copies.</summary>
        public ImageList ScaledImages
        {
            get
            {
                int size = DisplayScaling.AutoScale(16);
                if (size == 16 || Images == null) return Images;
                if (ImagesHighDpi != null && ImagesHighDpi != Images) return ImagesHighDpi;
                var list = new ImageList { ColorDepth = ColorDepth.Depth32Bit, ImageSize = new Size(size, size) };
                list.Images.AddRange(DisplayScaledImages.Get(Images.Images.Cast<Image>().ToList(), Images.ImageSize, size).ToArray());
                return list;
            }
        }

        public AlphaImageList ScaledAlphaImages
        {
            get
            {
                int size = DisplayScaling.AutoScale(16);
                if (size == 16 || AlphaImages == null) return AlphaImages;
                if (AlphaImagesHighDpi != null && AlphaImagesHighDpi != AlphaImages) return AlphaImagesHighDpi;
                var list = new AlphaImageList { ImageSize = new Size(size, size) };
                list.Images.AddRange(DisplayScaledAlphaImages.Get(AlphaImages.Images, AlphaImages.ImageSize, size));
                return list;
            }
        }

        protected virtual void LoadImages() { }

        public virtual void CodeCompletion(string text, StringItemInfo[] textData, Point position, CodeCompletionArgs e) { }

        public virtual ICodeSnippetsProvider GetCodeSnippets(string language) => null;

        public virtual ISyntaxNode FindMember(ISyntaxNode node, string name) => node?.FindNode(name, false);

        protected virtual void Dispose(bool disposing) { }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
