// Stand-in for the editor core's text source: the lines an editor shows, with undo, search and file I/O.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Veldevik.Syntax;
using Veldevik.Syntax.Lexer;

namespace Veldevik.Editor.TextSource
{
    [Flags]
    public enum SearchOptions
    {
        None = 0,
        CaseSensitive = 1,
        WholeWordsOnly = 2,
        RegularExpressions = 4,
        BackwardSearch = 8,
        SearchHiddenText = 16,
        EntireScope = 32,
        FindTextAtCursor = 64,
        FindSelectedText = 128,
        PromptOnReplace = 256,
        SelectionOnly = 512,
    }

    public enum UpdateReason
    {
        Other,
        Edit,
        Insert,
        Delete,
        Navigate,
    }

    [Flags]
    public enum NotifyState
    {
        None = 0,
        ModifiedText = 1,
        ModifiedChanged = 2,
        ReadOnlyChanged = 4,
        OverwriteChanged = 8,
        PositionChanged = 16,
        FileNameChanged = 32,
        Undo = 64,
    }

    public class NotifyEventArgs : EventArgs
    {
        public NotifyEventArgs(NotifyState state)
        {
            State = state;
        }

        public NotifyState State { get; }
    }

    /// <summary>The lines of a text source.</summary>
    public interface IStrings : IStringList
    {
        void LoadFile(string fileName);
        void LoadFile(string fileName, Encoding encoding);
        void SaveFile(string fileName);
        int GetCharIndexFromPosition(Point position);
        Point GetPositionFromCharIndex(int index);
        bool Find(string text, SearchOptions options, Regex expression, ref Point position, out int length, out Match match, bool continueSearch);
    }

    public class StringList : List<string>, IStrings
    {
        private readonly TextSource owner;

        public StringList() { }

        public StringList(TextSource owner)
        {
            this.owner = owner;
        }

        public ILexer Lexer { get; set; }
        public bool UseSpaces { get; set; }
        public int TabSize { get; set; } = 4;

        public string Text
        {
            get => string.Join(Environment.NewLine, this);
            set
            {
                SetLines(value);
                owner?.OnLinesReplaced();
            }
        }

        internal void SetLines(string value)
        {
            Clear();
            AddRange((value ?? string.Empty).Replace("\r\n", "\n").Replace('\r', '\n').Split('\n'));
        }

        public void LoadFile(string fileName) => LoadFile(fileName, Encoding.UTF8);

        public void LoadFile(string fileName, Encoding encoding)
        {
            Text = File.ReadAllText(fileName, encoding);
            if (owner != null)
            {
                owner.FileName = fileName;
                owner.Modified = false;
            }
        }

        public void SaveFile(string fileName) => File.WriteAllText(fileName, Text);

        public int GetCharIndexFromPosition(Point position)
        {
            int index = 0;
            int y = Math.Max(0, Math.Min(position.Y, Count - 1));
            for (int i = 0; i < y; i++) index += this[i].Length + Environment.NewLine.Length;
            return index + (Count == 0 ? 0 : Math.Max(0, Math.Min(position.X, this[y].Length)));
        }

        public Point GetPositionFromCharIndex(int index)
        {
            for (int i = 0; i < Count; i++)
            {
                if (index <= this[i].Length) return new Point(index, i);
                index -= this[i].Length + Environment.NewLine.Length;
                if (index < 0) return new Point(this[i].Length, i);
            }
            return Count == 0 ? Point.Empty : new Point(this[Count - 1].Length, Count - 1);
        }

        /// <summary>
        /// Finds text (or a regular expression) from position, forward or backward; with EntireScope the search
        /// wraps round the whole text. On success position is the start of the match.
        /// </summary>
        public bool Find(string text, SearchOptions options, Regex expression, ref Point position, out int length, out Match match, bool continueSearch)
        {
            length = 0;
            match = null;
            var all = Text;
            bool backward = (options & SearchOptions.BackwardSearch) != 0;
            if (expression == null)
            {
                var pattern = (options & SearchOptions.RegularExpressions) != 0 ? text : Regex.Escape(text ?? string.Empty);
                if ((options & SearchOptions.WholeWordsOnly) != 0) pattern = @"\b" + pattern + @"\b";
                var regexOptions = (options & SearchOptions.CaseSensitive) != 0 ? RegexOptions.None : RegexOptions.IgnoreCase;
                if (backward) regexOptions |= RegexOptions.RightToLeft;
                expression = new Regex(pattern, regexOptions | RegexOptions.Multiline);
            }
            int start = GetCharIndexFromPosition(position);
            if (continueSearch) start += backward ? -1 : 1;
            start = Math.Max(0, Math.Min(start, all.Length));
            match = expression.Match(all, start);
            if (!match.Success && (options & SearchOptions.EntireScope) != 0)
                match = expression.Match(all, backward ? all.Length : 0);
            if (!match.Success) return false;
            length = match.Length;
            position = GetPositionFromCharIndex(match.Index);
            return true;
        }
    }

    public interface ITextSource
    {
        string FileName { get; set; }
        bool ReadOnly { get; set; }
        bool Modified { get; set; }
        bool Overwrite { get; set; }
        IStrings Lines { get; }
        string Text { get; set; }
        Point Position { get; set; }
        ILexer Lexer { get; set; }
        bool CanUndo();
        bool CanRedo();
        int Undo(bool groupUndo);
        int Redo();
        int BeginUpdate(UpdateReason reason);
        int EndUpdate();
        bool InsertBlock(string text, bool select);
        bool DeleteBlock(int length);
        void SaveFile(string fileName);
        event EventHandler<NotifyEventArgs> StateChanged;
    }

    /// <summary>Holds the text as lines, keeps an undo and redo history of whole-text states, and tells its editors of changes.</summary>
    public class TextSource : ITextSource
    {
        private readonly Stack<KeyValuePair<string, Point>> undo = new Stack<KeyValuePair<string, Point>>();
        private readonly Stack<KeyValuePair<string, Point>> redo = new Stack<KeyValuePair<string, Point>>();
        private readonly StringList lines;
        private int updateCount;
        private bool modified;
        private bool readOnly;
        private bool overwrite;
        private string fileName = string.Empty;
        private Point position;

        public TextSource()
        {
            lines = new StringList(this);
            lines.Add(string.Empty);
        }

        public event EventHandler<NotifyEventArgs> StateChanged;

        public IStrings Lines => lines;

        public ILexer Lexer
        {
            get => lines.Lexer;
            set => lines.Lexer = value;
        }

        public string FileName
        {
            get => fileName;
            set
            {
                fileName = value;
                OnStateChanged(NotifyState.FileNameChanged);
            }
        }

        public bool ReadOnly
        {
            get => readOnly;
            set
            {
                readOnly = value;
                OnStateChanged(NotifyState.ReadOnlyChanged);
            }
        }

        public bool Modified
        {
            get => modified;
            set
            {
                if (modified == value) return;
                modified = value;
                OnStateChanged(NotifyState.ModifiedChanged);
            }
        }

        public bool Overwrite
        {
            get => overwrite;
            set
            {
                overwrite = value;
                OnStateChanged(NotifyState.OverwriteChanged);
            }
        }

        public Point Position
        {
            get => position;
            set
            {
                position = value;
                OnStateChanged(NotifyState.PositionChanged);
            }
        }

        public string Text
        {
            get => lines.Text;
            set => Edit(value, Point.Empty);
        }

        /// <summary>Replaces the whole text as one undoable edit.</summary>
        public void Edit(string newText, Point newPosition)
        {
            var old = lines.Text;
            if (old == newText) return;
            if (updateCount == 0 || !undoTakenInUpdate)
            {
                undo.Push(new KeyValuePair<string, Point>(old, position));
                redo.Clear();
                undoTakenInUpdate = updateCount > 0;
            }
            lines.SetLines(newText);
            position = newPosition;
            modified = true;
            OnStateChanged(NotifyState.ModifiedText | NotifyState.ModifiedChanged);
        }

        private bool undoTakenInUpdate;

        /// <summary>The lines were replaced as a whole (such as by loading a file): the history starts anew.</summary>
        internal void OnLinesReplaced()
        {
            undo.Clear();
            redo.Clear();
            position = Point.Empty;
            OnStateChanged(NotifyState.ModifiedText);
        }

        public bool CanUndo() => undo.Count > 0;
        public bool CanRedo() => redo.Count > 0;

        public int Undo(bool groupUndo) => Restore(undo, redo, undo.Count > 1);

        public int Redo() => Restore(redo, undo, true);

        /// <summary>Goes back to the last state of one history, keeping the current state in the other.</summary>
        private int Restore(Stack<KeyValuePair<string, Point>> from, Stack<KeyValuePair<string, Point>> to, bool modifiedAfter)
        {
            if (from.Count == 0) return 0;
            to.Push(new KeyValuePair<string, Point>(lines.Text, position));
            var state = from.Pop();
            lines.SetLines(state.Key);
            position = state.Value;
            modified = modifiedAfter;
            OnStateChanged(NotifyState.ModifiedText | NotifyState.Undo);
            return 1;
        }

        /// <summary>Edits between BeginUpdate and EndUpdate undo as one.</summary>
        public int BeginUpdate(UpdateReason reason)
        {
            if (updateCount == 0) undoTakenInUpdate = false;
            return ++updateCount;
        }

        public int EndUpdate()
        {
            if (updateCount > 0) updateCount--;
            return updateCount;
        }

        /// <summary>Inserts text at the position; the position moves past it.</summary>
        public bool InsertBlock(string text, bool select)
        {
            if (readOnly || string.IsNullOrEmpty(text)) return false;
            int index = lines.GetCharIndexFromPosition(position);
            var all = lines.Text;
            var newText = all.Insert(index, text.Replace("\r\n", "\n").Replace("\n", Environment.NewLine));
            var endIndex = index + text.Replace("\r\n", "\n").Replace("\n", Environment.NewLine).Length;
            var probe = new StringList();
            probe.Text = newText;
            Edit(newText, probe.GetPositionFromCharIndex(endIndex));
            return true;
        }

        /// <summary>Deletes length characters from the position.</summary>
        public bool DeleteBlock(int length)
        {
            if (readOnly || length <= 0) return false;
            int index = lines.GetCharIndexFromPosition(position);
            var all = lines.Text;
            length = Math.Min(length, all.Length - index);
            if (length <= 0) return false;
            Edit(all.Remove(index, length), position);
            return true;
        }

        public void SaveFile(string fileName)
        {
            lines.SaveFile(fileName);
            this.fileName = fileName;
            Modified = false;
        }

        protected virtual void OnStateChanged(NotifyState state) => StateChanged?.Invoke(this, new NotifyEventArgs(state));
    }
}
