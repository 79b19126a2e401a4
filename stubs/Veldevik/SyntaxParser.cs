// Stand-in for the editor core's parser base: what our parsers override, and the plain behaviour they fall back on.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Lexer;

namespace Veldevik.Syntax
{
    /// <summary>
    /// Declares the parser contract, the event-argument classes that carry parse, outlining,
    /// text-change and reference results, and a Component-based parser base that subclasses
    /// customise through virtual hooks called from the constructor before options and trigger
    /// characters are reset. ReparseText first calls StartParsing, which copies the joined text
    /// into source and records each line's start offset for PositionOf; it then feeds every line
    /// through the per-line ParseText, carrying the returned state into the next line, and finally
    /// raises Notified with the first and last it was given. Completion is passed to a repository
    /// created on first access, and syntax errors are collected by walking the tree from its root,
    /// each node before its children. Most of the remaining formatting, outlining, navigation and
    /// code-action members return false, zero, null, empty text or empty lists.
    /// </summary>
    public interface ISyntaxParser : ILexer
    {
        ISyntaxTree SyntaxTree { get; }
        SyntaxOptions Options { get; set; }
        ICodeCompletionRepository CompletionRepository { get; }
        char[] Delimiters { get; }
        ISyntaxNode GetNodeAt(Point position);
        void Prepare(string fileName, IStringList lines, PrepareReason reason);
        void Prepare(string fileName, IStringList lines, ISyntaxTree syntaxTree, bool useThread, PrepareReason reason = PrepareReason.None);
        void ReparseText(bool useThread, int first, int last);
        void CodeCompletion(string text, StringItemInfo[] textData, Point position, CodeCompletionArgs e);
        CodeCompletionType GetCompletionType(char ch);
        SymbolLocation FindDeclaration(Point position, bool includeNonSource = false);
        int FindReferences(Point position, IRangeList references, bool allDocuments = false);
        int GetSyntaxErrors(IList<ISyntaxError> errors);
    }

    public class SyntaxParserEventArgs : EventArgs
    {
        public SyntaxParserEventArgs(bool stylesChanged, bool wordsChanged, int fromLine, int toLine)
        {
            StylesChanged = stylesChanged;
            WordsChanged = wordsChanged;
            FromLine = fromLine;
            ToLine = toLine;
        }

        public bool StylesChanged { get; }
        public bool WordsChanged { get; }
        public int FromLine { get; }
        public int ToLine { get; }
    }

    public class OutliningEventArgs : EventArgs
    {
        public OutliningEventArgs(IList<IRange> ranges)
        {
            Ranges = ranges;
        }

        public IList<IRange> Ranges { get; }
    }

    public class TextChangesEventArgs : EventArgs
    {
        public TextChangesEventArgs(IList<ITextUndo> changes)
        {
            Changes = changes;
        }

        public IList<ITextUndo> Changes { get; }
    }

    public class HighlightReferencesEventArgs : EventArgs
    {
        public HighlightReferencesEventArgs(IList<IRange> references, Point position)
        {
            References = references;
            Position = position;
        }

        public IList<IRange> References { get; }
        public Point Position { get; }
    }

    public class StopParseException : Exception
    {
    }

    /// <summary>
    /// Base of every parser: holds the lines, the options and the syntax tree, colours nothing by itself,
    /// and hands completion to the repository its subclass creates.
    /// </summary>
    public class SyntaxParser : Component, ISyntaxParser, INotifier
    {
        private ILexScheme scheme = new LexScheme();
        private ICodeCompletionRepository repository;
        private string fileName;
        private char[] codeCompletionChars = new char[0];
        private char[] smartFormatChars = new char[0];
        private char[] autoIndentChars = new char[0];
        protected int currentPos;
        protected string source = string.Empty;
        private readonly List<int> lineStarts = new List<int> { 0 };

        public SyntaxParser()
        {
            SyntaxTree = new SyntaxNodeTree();
            InitLanguage();
            ResetOptions();
            ResetCodeCompletionChars();
            ResetSmartFormatChars();
            ResetAutoIndentChars();
            InitDefaultStyles();
        }

        public SyntaxParser(IContainer container) : this()
        {
            container?.Add(this);
        }

        /// <summary>Raised for every notification a parser posts (parsed, outlined, text changes, code actions ...).</summary>
        public event EventHandler<EventArgs> Notified;

        public virtual ILexScheme Scheme
        {
            get => scheme;
            set => scheme = value;
        }

        public virtual IStringList Strings { get; set; }

        public virtual string FileName
        {
            get => fileName;
            set => fileName = value;
        }

        public virtual string Description { get; set; }
        public bool UseScheme { get; set; }
        public SyntaxOptions Options { get; set; }
        public bool CaseSensitive { get; set; }
        public char[] Delimiters { get; set; } = " \t,.;:()[]{}<>=+-*/%&|^!~?\"'".ToCharArray();
        public int ParseInterval { get; set; } = SyntaxConsts.DefaultParseInterval;
        public ISyntaxTree SyntaxTree { get; protected set; }
        public FoldedRanges FoldedRanges { get; } = new FoldedRanges();

        public virtual char[] CodeCompletionChars
        {
            get => codeCompletionChars;
            set => codeCompletionChars = value ?? new char[0];
        }

        public virtual char[] SmartFormatChars
        {
            get => smartFormatChars;
            set => smartFormatChars = value ?? new char[0];
        }

        public virtual char[] AutoIndentChars
        {
            get => autoIndentChars;
            set => autoIndentChars = value ?? new char[0];
        }

        public ICodeCompletionRepository CompletionRepository
            => repository ?? (repository = CreateRepository());

        public virtual ICodeCompletionRepository CreateRepository() => new CodeCompletionRepository(CaseSensitive, SyntaxTree);

        protected virtual void InitLanguage() { }
        protected virtual void InitLexer() { }
        protected virtual void InitDefaultStyles() { }
        protected virtual void AfterLoad() { }

        public virtual void ResetOptions() => Options = SyntaxOptions.Highlight | SyntaxOptions.Outline | SyntaxOptions.SmartIndent | SyntaxOptions.CodeCompletion | SyntaxOptions.SyntaxErrors;
        public virtual bool ShouldSerializeOptions() => true;
        public virtual void ResetCodeCompletionChars() => CodeCompletionChars = new[] { '.' };
        public virtual bool ShouldSerializeCodeCompletionChars() => true;
        public virtual void ResetSmartFormatChars() => SmartFormatChars = new char[0];
        public virtual bool ShouldSerializeSmartFormatChars() => true;
        public virtual void ResetAutoIndentChars() => AutoIndentChars = new char[0];
        public virtual bool ShouldSerializeAutoIndentChars() => true;
        public virtual void ResetParseInterval() => ParseInterval = SyntaxConsts.DefaultParseInterval;
        public virtual bool ShouldSerializeParseInterval() => ParseInterval != SyntaxConsts.DefaultParseInterval;

        /// <summary>Adds a style to the scheme and returns its index.</summary>
        protected int AddStyle(string name, Color foreColor) => AddStyle(name, foreColor, Color.Empty, FontStyle.Regular, false);

        protected int AddStyle(string name, Color foreColor, FontStyle fontStyle, bool plainText)
            => AddStyle(name, foreColor, Color.Empty, fontStyle, plainText);

        protected int AddStyle(string name, Color foreColor, Color backColor, FontStyle fontStyle, bool plainText)
        {
            var style = new LexStyle(Scheme) { Name = name, ForeColor = foreColor, BackColor = backColor, FontStyle = fontStyle, PlainText = plainText };
            Scheme.Styles.Add(style);
            return style.Index;
        }

        public void Prepare(string fileName, IStringList lines, PrepareReason reason) => Prepare(fileName, lines, SyntaxTree, false, reason);

        /// <summary>Attaches the parser to a text (its lines and file name) before it parses it.</summary>
        public virtual void Prepare(string fileName, IStringList lines, ISyntaxTree syntaxTree, bool useThread, PrepareReason reason = PrepareReason.None)
        {
            FileName = fileName;
            if (lines != null) Strings = lines;
            if (syntaxTree != null) SyntaxTree = syntaxTree;
        }

        public virtual bool LoadFile(string fileName, Encoding encoding)
        {
            if (!File.Exists(fileName)) return false;
            FileName = fileName;
            if (Strings != null) Strings.Text = File.ReadAllText(fileName, encoding ?? Encoding.UTF8);
            return true;
        }

        /// <summary>Colours one line: the base leaves it plain and keeps the state.</summary>
        public virtual int ParseText(int state, int line, string str, ref StringItemInfo[] colorData) => state;

        /// <summary>Lexes the next token of a line from pos: the base takes the rest of the line as one plain token.</summary>
        public virtual int ParseText(int state, int line, string str, ref int pos, ref int len, ref int style)
        {
            len = str.Length - pos;
            pos = str.Length;
            style = 0;
            return state;
        }

        public virtual void ReparseText() => ReparseText(false, 0, int.MaxValue);

        public virtual void ReparseText(bool useThread) => ReparseText(useThread, 0, int.MaxValue);

        /// <summary>Reparses the text: the base colours every line in turn, then reports it parsed.</summary>
        public virtual void ReparseText(bool useThread, int first, int last)
        {
            StartParsing(FileName, first, last);
            if (Strings != null)
            {
                int state = 0;
                for (int i = 0; i < Strings.Count; i++)
                {
                    var line = Strings[i] ?? string.Empty;
                    var colorData = new StringItemInfo[line.Length];
                    state = ParseText(state, i, line, ref colorData);
                }
            }
            Notify(new SyntaxParserEventArgs(true, true, first, last));
        }

        public virtual void StartParsing(string fileName, int first, int last)
        {
            source = Strings?.Text ?? string.Empty;
            currentPos = 0;
            lineStarts.Clear();
            lineStarts.Add(0);
            for (int i = source.IndexOf('\n'); i >= 0; i = source.IndexOf('\n', i + 1))
                lineStarts.Add(i + 1);
        }

        /// <summary>The (column, line) of a character index of the text being parsed.</summary>
        protected Point PositionOf(int index)
        {
            int line = lineStarts.BinarySearch(index);
            if (line < 0) line = ~line - 1;
            return new Point(index - lineStarts[line], line);
        }

        public virtual void StopParsing() { }
        public virtual bool SupportsAsyncParsing() => false;
        public virtual bool SupportsAdvancedFormatting() => false;
        public virtual bool SupportsTextChanges() => false;
        public virtual bool SupportsContentDividers() => false;
        public virtual void Reset() => SyntaxTree?.Clear();

        public virtual void Notify(EventArgs e) => Notified?.Invoke(this, e);

        /// <summary>Reports the whole text parsed.</summary>
        protected virtual void OnTextParsed() => Notify(new SyntaxParserEventArgs(true, true, 0, int.MaxValue));

        /// <summary>A notification from a shared source (such as the solution the parser works in): the text is parsed again.</summary>
        public virtual void Notification(object sender, EventArgs e) => ReparseText(false, 0, int.MaxValue);

        public bool HasCompletionRepository => repository != null;

        public CodeSnippetMembers CodeSnippets { get; } = new CodeSnippetMembers();

        /// <summary>Finds the first member whose name starts with name.</summary>
        protected bool FindMember(string name, IListMembers list, out int index)
        {
            index = -1;
            if (string.IsNullOrEmpty(name) || list == null) return false;
            for (int i = 0; i < list.Count; i++)
            {
                if (list[i] is IListMember m && m.Name != null && m.Name.StartsWith(name, CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase))
                {
                    index = i;
                    return true;
                }
            }
            return false;
        }

        public virtual CodeCompletionType GetCompletionType(CodeCompletionArgs e)
            => e.CompletionType != CodeCompletionType.None ? e.CompletionType : e.KeyChar == '\0' ? CodeCompletionType.ListMembers : GetCompletionType(e.KeyChar);

        public virtual void OnTextChanged(ITextUndo operation) { }
        public virtual void PositionChanged(int x, int y, int deltaX, int deltaY) { }

        // code completion
        public virtual CodeCompletionType GetCompletionType(char ch)
            => Array.IndexOf(CodeCompletionChars, ch) >= 0 ? CodeCompletionType.ListMembers : CodeCompletionType.None;

        public virtual CodeCompletionType GetCompletionType(CodeCompletionArgs e, StringItemInfo[] textData, Point position)
            => e.CompletionType != CodeCompletionType.None ? e.CompletionType : e.KeyChar == '\0' ? CodeCompletionType.ListMembers : GetCompletionType(e.KeyChar);

        /// <summary>The innermost syntax node at the position.</summary>
        public virtual ISyntaxNode GetNodeAt(Point position) => SyntaxTree?.Root?.FindNode(position);

        public virtual bool IsCodeCompletionChar(char ch, byte style, ref int interval) => Array.IndexOf(CodeCompletionChars, ch) >= 0;

        public virtual void CodeCompletion(string text, StringItemInfo[] textData, Point position, CodeCompletionArgs e)
        {
            CompletionRepository?.CodeCompletion(text, textData, position, e);
        }

        public virtual bool ProcessAutoComplete(string text, Point position, out string code) { code = null; return false; }
        public virtual bool ProcessSnippetBody(string text, Point position, out string code) { code = null; return false; }

        // indentation and formatting
        public virtual int GetSmartIndent(int index, bool autoIndent) => GetSmartIndent(index, autoIndent, out _);

        public virtual int GetSmartIndent(int index, bool autoIndent, out bool actualPosition)
        {
            actualPosition = false;
            if (Strings == null || index <= 0 || index > Strings.Count) return 0;
            return IndexOfNonWhitespaceChar(Strings[index - 1]);
        }

        public virtual string GetSmartIndentString(int index, bool autoIndent, bool useSpaces, int spacesInTab)
        {
            int n = GetSmartIndent(index, autoIndent);
            return useSpaces || spacesInTab <= 0 ? new string(' ', n) : new string('\t', n / spacesInTab) + new string(' ', n % spacesInTab);
        }

        public virtual bool SmartFormat(ref Point pos, bool useSpaces, int spacesInTab, ITextUndoList operations, string key = "") => false;
        public virtual bool SmartFormat(ref Point start, ref Point end, bool useSpaces, int spacesInTab, bool extended, ITextUndoList operations) => false;

        public virtual string GetSingleLineComment() => string.Empty;

        public virtual bool GetMultiLineComment(out string start, out string end)
        {
            start = end = null;
            return false;
        }

        public virtual string GetXmlComment() => string.Empty;

        public static int IndexOfNonWhitespaceChar(string line)
        {
            if (line == null) return 0;
            for (int i = 0; i < line.Length; i++)
                if (!char.IsWhiteSpace(line[i])) return i;
            return line.Length;
        }

        // outlining and structure
        public virtual void Outline() { }

        public virtual int Outline(IList<IRange> ranges) => 0;

        protected virtual void ProcessIndentationBasedFolding() { }

        public virtual int GetStructureGuideLines(IList<IRange> guideLines) => 0;
        public virtual int GetContentDividers(IList<int> dividers) => 0;
        public virtual IRange GetRangeAt(Point position) => null;
        public virtual IRange GetRangeAt(Point position, IList<IRange> ranges)
            => ranges?.LastOrDefault(r => Parsers.Advanced.SyntaxNode.Contains(r, position));
        public virtual IRange GetDeclarationAt(Point position) => null;
        public virtual IRange GetActiveStatementAt(Point position) => null;

        // errors
        public virtual int GetSyntaxErrors(IList<ISyntaxError> errors)
        {
            GetSyntaxErrors(errors, SyntaxTree?.Root);
            return errors.Count;
        }

        protected virtual void GetSyntaxErrors(IList<ISyntaxError> errors, ISyntaxNode node)
        {
            if (node == null) return;
            if (node.HasErrors)
                foreach (var error in node.Errors) errors.Add(error);
            if (node.HasChildren)
                foreach (var child in node.ChildList) GetSyntaxErrors(errors, child);
        }

        // navigation
        public virtual object FindDeclaration(string text, Point position) => null;
        public virtual SymbolLocation FindDeclaration(Point position, bool includeNonSource = false) => null;
        public virtual Task<SymbolLocation> FindDeclarationAsync(Point position, CancellationToken cancellationToken = default)
            => Task.FromResult(FindDeclaration(position));
        public virtual void FindReferences(Point position) { }
        public virtual int FindReferences(Point position, IRangeList references, bool allDocuments = false) => 0;
        public virtual Task FindReferencesAsync(Point position, CancellationToken cancellationToken = default)
        {
            FindReferences(position);
            return Task.CompletedTask;
        }
        public virtual Task<int> FindReferencesAsync(Point position, IRangeList references, bool allDocuments, CancellationToken cancellationToken)
            => Task.FromResult(FindReferences(position, references, allDocuments));
        public virtual int FindImplementations(Point position, IRangeList references, bool allDocuments = true) => 0;
        public virtual Task<int> FindImplementationsAsync(Point position, IRangeList references, bool allDocuments, CancellationToken cancellationToken)
            => Task.FromResult(FindImplementations(position, references, allDocuments));

        // code actions
        public virtual void FindCodeActions(Point position, Point startPos, Point endPos, ISyntaxError error, bool allDocuments = false) { }
        public virtual Task<IList<ICodeFix>> GetCodeFixesAsync(ISyntaxError error, bool allDocuments, CancellationToken cancellationToken)
            => Task.FromResult<IList<ICodeFix>>(new List<ICodeFix>());
        public virtual Task<IList<ICodeRefactor>> GetCodeRefactorsAsync(Point startPos, Point endPos, bool allDocuments, CancellationToken cancellationToken)
            => Task.FromResult<IList<ICodeRefactor>>(new List<ICodeRefactor>());
        public virtual Task<bool> HasCodeFixesAsync(ISyntaxError error, bool allDocuments = false, CancellationToken cancellationToken = default)
            => Task.FromResult(false);
        public virtual Task<bool> HasCodeRefactorsAsync(Point startPos, Point endPos, bool allDocuments = false, CancellationToken cancellationToken = default)
            => Task.FromResult(false);
    }
}
