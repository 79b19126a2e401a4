// Stand-in for the editor core's Veldevik.Syntax types (nodes, trees, errors, text lists, undo records).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Text;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Lexer;

namespace Veldevik.Syntax
{
    [Flags]
    public enum SyntaxOptions : long
    {
        None = 0,
        Highlight = 0x1,
        Outline = 0x2,
        SmartIndent = 0x4,
        CodeCompletion = 0x8,
        SyntaxErrors = 0x10,
        Errors = SyntaxErrors,
        BraceMatch = 0x20,
        QuoteMatch = 0x40,
        AutoCodeCompletion = 0x80,
        ShowDescription = 0x100,
        ShowParameters = 0x200,
        HoverInfo = 0x400,
        ParseBackground = 0x800,
        ParseVisible = 0x1000,
        Outlining = 0x2000,
        LineNumbers = 0x4000,
        TrackEndOfLine = 0x8000,
        ShowTabs = 0x10000,
        SelectionHighlight = 0x20000,
        AutoEnclosePairs = 0x40000,
        IndentationBasedFolding = 0x80000,
        MiddleAndAtTheEndTriggers = 0x100000,
        CodeCompletionInString = 0x200000,
        NotifyParseEvents = 0x400000,
        AsyncSyntax = 0x800000,
        FastParsing = 0x1000000,
        FolderOutline = 0x2000000 | Outline,
        OutlineComments = 0x4000000,
        PortableLexer = 0x8000000,
        RenderGuideLines = 0x10000000,
        DeclarationGuideLines = 0x20000000 | RenderGuideLines,
        StatementsGuideLines = 0x40000000 | RenderGuideLines,
        CaseSensitive = 0x80000000,
        VbSyntax = 0x100000000,
        NoCorrectWordCase = 0x200000000,
        AutoExtendStrings = 0x400000000,
    }

    /// <summary>Parser flags kept in <see cref="SyntaxOptions"/>.</summary>
    public static class ParserOptions
    {
        public const SyntaxOptions NoCorrectWordCase = SyntaxOptions.NoCorrectWordCase;
    }

    public enum PrepareReason
    {
        None,
        Default,
        File,
        NewFile,
        FileSelect,
        FileDeactivate,
    }

    public enum SyntaxErrorType
    {
        Error,
        Warning,
        Info,
        Hint,
        Hidden,
    }

    [Flags]
    public enum SyntaxNodeOptions
    {
        None = 0,
        SmartIndentOpen = 1,
        SmartIndentClose = 2,
        SmartIndentScoped = 4,
    }

    public interface ISyntaxError
    {
        string Name { get; set; }
        string Description { get; set; }
        string ErrorCode { get; set; }
        SyntaxErrorType ErrorType { get; set; }
        IRange Range { get; set; }
        Point Position { get; set; }
        object UserData { get; set; }
    }

    public class SyntaxError : ISyntaxError
    {
        public SyntaxError() { }

        public SyntaxError(Point position, string name, string description, string errorCode)
        {
            Range = new Common.Range(position, position);
            Name = name;
            Description = description;
            ErrorCode = errorCode;
        }

        public string Name { get; set; }
        public string Description { get; set; }
        public string ErrorCode { get; set; }
        public SyntaxErrorType ErrorType { get; set; }
        public IRange Range { get; set; } = new Common.Range();

        public Point Position
        {
            get => Range?.StartPoint ?? Point.Empty;
            set => Range = new Common.Range(value, Range?.EndPoint ?? value);
        }

        public object UserData { get; set; }

        public override string ToString() => $"{Position.Y + 1},{Position.X + 1}: {Description}";
    }

    public interface ISyntaxErrors : IList<ISyntaxError>
    {
    }

    public class SyntaxErrors : List<ISyntaxError>, ISyntaxErrors
    {
    }

    public interface ISyntaxNode
    {
        string Name { get; set; }
        int NodeType { get; set; }
        ISyntaxNode Parent { get; set; }
        Point Position { get; set; }
        IRange Range { get; set; }
        SyntaxNodeOptions Options { get; set; }
        IList<ISyntaxNode> ChildList { get; }
        bool HasChildren { get; }
        int Count { get; }
        ISyntaxNode this[int index] { get; }
        IList<ISyntaxError> Errors { get; }
        bool HasErrors { get; }
        int Level { get; }
        object Tag { get; set; }
        object Value { get; set; }
        int AddChild(ISyntaxNode node);
        ISyntaxNode FindAttribute(string name);
        ISyntaxNode FindNode(string name, bool recursive);
        ISyntaxNode FindNode(Point position);
        ISyntaxNode FindNode(int nodeType);
        ISyntaxNode FindNode(ISyntaxNode key, IComparer<ISyntaxNode> comparer);
        int GetIndent();
        int GetIndent(int line, int indent, ref bool actualPosition);
    }

    public interface ISyntaxTree
    {
        ISyntaxNode Root { get; set; }
        ISyntaxNode Current { get; }
        void Push(ISyntaxNode node);
        ISyntaxNode Pop();
        void Clear();
    }

    /// <summary>A tree with a stack of open nodes: new nodes are added under the node on top.</summary>
    public class SyntaxNodeTree : ISyntaxTree
    {
        private readonly Stack<ISyntaxNode> stack = new Stack<ISyntaxNode>();

        public SyntaxNodeTree()
        {
            Clear();
        }

        public ISyntaxNode Root { get; set; }
        public ISyntaxNode Current => stack.Count > 0 ? stack.Peek() : Root;

        public void Push(ISyntaxNode node) => stack.Push(node);

        public ISyntaxNode Pop() => stack.Count > 0 ? stack.Pop() : null;

        public void Clear()
        {
            stack.Clear();
            Root = new Parsers.Advanced.SyntaxNode(Point.Empty, string.Empty, 0);
        }
    }

    /// <summary>The text lines a parser works on.</summary>
    public interface IStringList : IList<string>
    {
        string Text { get; set; }
        ILexer Lexer { get; set; }
        bool UseSpaces { get; set; }
        int TabSize { get; set; }
    }

    /// <summary>Colour data of one character of a line: the lexer style index and extra text style.</summary>
    public struct StringItemInfo
    {
        public byte Data;
        public TextStyle TextStyle;

        public StringItemInfo(byte data)
        {
            Data = data;
            TextStyle = TextStyle.None;
        }
    }

    [Flags]
    public enum TextStyle
    {
        None = 0,
        Bold = 1,
        Italic = 2,
        Underline = 4,
        WaveLine = 8,
        Outlined = 16,
    }

    public interface ITextUndo
    {
        Point Position { get; set; }
        Point EndPosition { get; set; }
        string Text { get; set; }
        string FileName { get; set; }
        int Start { get; set; }
        int Len { get; set; }
    }

    public class TextUndo : ITextUndo
    {
        public TextUndo() { }

        public TextUndo(Point position, Point endPosition, string text, string fileName)
        {
            Position = position;
            EndPosition = endPosition;
            Text = text;
            FileName = fileName;
        }

        public TextUndo(int x, int y, string text, string fileName)
            : this(new Point(x, y), new Point(x, y), text, fileName)
        {
        }

        public Point Position { get; set; }
        public Point EndPosition { get; set; }
        public string Text { get; set; }
        public string FileName { get; set; }

        /// <summary>Character offset of the change in the whole text.</summary>
        public int Start { get; set; }

        /// <summary>Number of characters the change replaces.</summary>
        public int Len { get; set; }
    }

    public interface ITextUndoList : IList<ITextUndo>
    {
    }

    public class TextUndoList : List<ITextUndo>, ITextUndoList
    {
    }

    public interface IOutlineRange : IRange
    {
        int Level { get; set; }
        bool Visible { get; set; }
        string DisplayText { get; set; }
    }

    public class OutlineRange : Common.Range, IOutlineRange
    {
        public OutlineRange() { Visible = true; }

        public OutlineRange(Point start, Point end, int level, string displayText)
            : base(start, end)
        {
            Level = level;
            DisplayText = displayText;
            Visible = true;
        }

        public OutlineRange(Point start, Point end, int level, string displayText, bool visible)
            : this(start, end, level, displayText)
        {
            Visible = visible;
        }

        public int Level { get; set; }
        public bool Visible { get; set; }
        public string DisplayText { get; set; }
    }

    /// <summary>A range folded by indentation: the level is the indent of its first line.</summary>
    public class FoldedRange : OutlineRange
    {
        public FoldedRange(Point start, Point end, int level) : base(start, end, level, "...") { }
    }

    public class FoldedRanges : List<IRange>
    {
        private int updateCount;

        public void BeginUpdate() => updateCount++;

        public void EndUpdate()
        {
            if (updateCount > 0) updateCount--;
        }

        /// <summary>The innermost range that holds the line.</summary>
        public IRange FindRange(int line)
        {
            IRange result = null;
            foreach (var r in this)
                if (r.StartPoint.Y <= line && line <= r.EndPoint.Y && (result == null || (r as IOutlineRange)?.Level >= (result as IOutlineRange)?.Level)) result = r;
            return result;
        }
    }
}

namespace Veldevik.Syntax.Parsers.Advanced
{
    public class SyntaxNode : ISyntaxNode
    {
        private List<ISyntaxNode> children;
        private List<ISyntaxError> errors;

        public SyntaxNode() { }

        public SyntaxNode(Point position, string name, int nodeType)
        {
            Position = position;
            Name = name;
            NodeType = nodeType;
            Range = new Common.Range(position, position);
        }

        public SyntaxNode(string name, int nodeType) : this(Point.Empty, name, nodeType) { }

        public string Name { get; set; }
        public int NodeType { get; set; }
        public ISyntaxNode Parent { get; set; }
        public Point Position { get; set; }
        public IRange Range { get; set; } = new Common.Range();
        public SyntaxNodeOptions Options { get; set; }
        public object Tag { get; set; }
        public object Value { get; set; }
        public IList<ISyntaxNode> ChildList => children ?? (children = new List<ISyntaxNode>());
        public bool HasChildren => children != null && children.Count > 0;
        public int Count => children?.Count ?? 0;
        public ISyntaxNode this[int index] => children[index];
        public IList<ISyntaxError> Errors => errors ?? (errors = new List<ISyntaxError>());
        public bool HasErrors => errors != null && errors.Count > 0;

        public int Level
        {
            get
            {
                int level = 0;
                for (var p = Parent; p != null; p = p.Parent) level++;
                return level;
            }
        }

        public int AddChild(ISyntaxNode node)
        {
            node.Parent = this;
            ChildList.Add(node);
            return children.Count - 1;
        }

        public ISyntaxNode FindAttribute(string name) => FindNode(name, false);

        public ISyntaxNode FindNode(string name, bool recursive)
        {
            if (children == null) return null;
            foreach (var child in children)
            {
                if (string.Equals(child.Name, name, StringComparison.OrdinalIgnoreCase)) return child;
                if (recursive)
                {
                    var found = child.FindNode(name, true);
                    if (found != null) return found;
                }
            }
            return null;
        }

        /// <summary>The innermost node whose range holds the position.</summary>
        public ISyntaxNode FindNode(Point position)
        {
            if (children != null)
            {
                foreach (var child in children)
                {
                    if (Contains(child.Range, position))
                        return child.FindNode(position) ?? child;
                }
            }
            return Contains(Range, position) ? this : null;
        }

        public ISyntaxNode FindNode(int nodeType) => children?.FirstOrDefault(c => c.NodeType == nodeType);

        /// <summary>The first child that the comparer finds equal to the key.</summary>
        public ISyntaxNode FindNode(ISyntaxNode key, IComparer<ISyntaxNode> comparer)
            => children?.FirstOrDefault(c => comparer.Compare(c, key) == 0);

        /// <summary>Indent of a line inside this node: the given indent, or the node's own level when none is given.</summary>
        public int GetIndent(int line, int indent, ref bool actualPosition)
        {
            actualPosition = false;
            return indent >= 0 ? indent : GetIndent();
        }

        internal static bool Contains(IRange range, Point p)
        {
            if (range == null) return false;
            var s = range.StartPoint;
            var e = range.EndPoint;
            bool afterStart = p.Y > s.Y || (p.Y == s.Y && p.X >= s.X);
            bool beforeEnd = p.Y < e.Y || (p.Y == e.Y && p.X <= e.X);
            return afterStart && beforeEnd;
        }

        public int GetIndent()
        {
            int indent = 0;
            for (ISyntaxNode p = Parent; p != null; p = p.Parent)
                if ((p.Options & SyntaxNodeOptions.SmartIndentOpen) != 0 || p.Parent != null) indent++;
            return indent;
        }

        public override string ToString() => Name;
    }

}

namespace Veldevik.Parse
{
    /// <summary>Visual Basic parser flags kept in <see cref="SyntaxOptions"/>.</summary>
    public static class VBSyntaxOptions
    {
        public const Syntax.SyntaxOptions AutoExtendStrings = Syntax.SyntaxOptions.AutoExtendStrings;
    }
}
