// Stand-in for the editor core's SyntaxEdit control: a Windows Forms text editor over a TextSource that edits, selects,
// finds and hands its text to the parser it is given. Painting is the plain text box's; it colours nothing.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using Veldevik.Common;
using Veldevik.Editor.Dialogs;
using Veldevik.Editor.TextSource;
using Veldevik.Syntax;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Lexer;

namespace Veldevik.Editor
{
    /// <summary>Key bindings of the editor: a key (with modifiers) in a key state runs an action.</summary>
    public interface IKeyList
    {
        void Add(Keys keys, EventHandler action, int state = 0);
        bool Remove(Keys keys, int state);
        EventHandler Find(Keys keys, int state);
    }

    public class KeyList : IKeyList
    {
        private readonly Dictionary<KeyValuePair<Keys, int>, EventHandler> items = new Dictionary<KeyValuePair<Keys, int>, EventHandler>();

        public void Add(Keys keys, EventHandler action, int state = 0) => items[new KeyValuePair<Keys, int>(keys, state)] = action;

        public bool Remove(Keys keys, int state) => items.Remove(new KeyValuePair<Keys, int>(keys, state));

        public EventHandler Find(Keys keys, int state)
        {
            if (items.TryGetValue(new KeyValuePair<Keys, int>(keys, state), out var action)) return action;
            return items.TryGetValue(new KeyValuePair<Keys, int>(keys, -1), out action) ? action : null;
        }
    }

    /// <summary>Paints a completion hint's content instead of the default painter.</summary>
    public interface ICustomPaint
    {
        void Paint(Graphics graphics, Rectangle bounds, ICodeCompletionProvider provider);
    }

    public class Painter
    {
        private readonly Control owner;

        public Painter(Control owner)
        {
            this.owner = owner;
        }

        public int FontHeight => owner.Font.Height;
    }

    public class Outlining
    {
        public bool AllowOutlining { get; set; }
    }

    /// <summary>The hint window of quick info and parameter info: it shows the provider's description.</summary>
    public class CodeCompletionHint : Label
    {
        private ICodeCompletionProvider provider;

        public CodeCompletionHint()
        {
            AutoSize = true;
            BorderStyle = BorderStyle.FixedSingle;
            BackColor = SystemColors.Info;
            Visible = false;
        }

        public ICodeCompletionProvider Provider
        {
            get => provider;
            set
            {
                provider = value;
                Text = value == null || value.Count == 0 ? string.Empty : value.GetDescription(Math.Max(0, value.SelIndex));
            }
        }
    }

    /// <summary>The editor's selection over its text box.</summary>
    public class Selection
    {
        private readonly SyntaxEdit owner;

        internal Selection(SyntaxEdit owner)
        {
            this.owner = owner;
        }

        public event EventHandler SelectionChanged;

        internal void OnSelectionChanged() => SelectionChanged?.Invoke(owner, EventArgs.Empty);

        private TextBoxBase Box => owner.TextBox;

        public string SelectedText
        {
            get => Box.SelectedText;
            set
            {
                Delete();
                owner.Source.InsertBlock(value, true);
            }
        }

        public bool IsEmpty => Box.SelectionLength == 0;
        public bool CanCut() => !IsEmpty && !owner.Source.ReadOnly;
        public bool CanCopy() => !IsEmpty;
        public bool CanPaste() => !owner.Source.ReadOnly && Clipboard.ContainsText();
        public bool CanDelete() => !owner.Source.ReadOnly;

        public void Copy()
        {
            if (!IsEmpty) Clipboard.SetText(SelectedText);
        }

        public void Cut()
        {
            if (!CanCut()) return;
            Copy();
            Delete();
        }

        public void Paste()
        {
            if (!CanPaste()) return;
            owner.Source.BeginUpdate(UpdateReason.Edit);
            Delete();
            owner.Source.InsertBlock(Clipboard.GetText(), false);
            owner.Source.EndUpdate();
        }

        /// <summary>Deletes the selected text; with nothing selected, nothing changes.</summary>
        public void Delete()
        {
            if (IsEmpty || owner.Source.ReadOnly) return;
            int start = Box.SelectionStart, length = Box.SelectionLength;
            owner.Source.Position = owner.Source.Lines.GetPositionFromCharIndex(start);
            owner.Source.DeleteBlock(length);
        }

        /// <summary>Deletes the selection, or the character right of the caret.</summary>
        public void DeleteRight()
        {
            if (!IsEmpty) Delete();
            else
            {
                owner.Source.Position = owner.Position;
                owner.Source.DeleteBlock(1);
            }
        }

        public void SelectAll() => Box.SelectAll();

        public void Clear() => Box.SelectionLength = 0;

        public void SelectWord()
        {
            var text = Box.Text;
            int start = Box.SelectionStart, end = start;
            while (start > 0 && (char.IsLetterOrDigit(text[start - 1]) || text[start - 1] == '_')) start--;
            while (end < text.Length && (char.IsLetterOrDigit(text[end]) || text[end] == '_')) end++;
            Box.Select(start, end - start);
        }

    }

    public class Printing
    {
        private readonly SyntaxEdit owner;
        private int nextLine;

        internal Printing(SyntaxEdit owner)
        {
            this.owner = owner;
        }

        private PrintDocument CreateDocument()
        {
            var doc = new PrintDocument { DocumentName = owner.Source.FileName };
            doc.BeginPrint += (s, e) => nextLine = 0;
            doc.PrintPage += (s, e) =>
            {
                float y = e.MarginBounds.Top;
                var lines = owner.Source.Lines;
                while (nextLine < lines.Count && y + owner.Font.Height <= e.MarginBounds.Bottom)
                {
                    e.Graphics.DrawString(lines[nextLine++], owner.Font, Brushes.Black, e.MarginBounds.Left, y);
                    y += owner.Font.Height;
                }
                e.HasMorePages = nextLine < lines.Count;
            };
            return doc;
        }

        public void Print()
        {
            using (var dialog = new PrintDialog { Document = CreateDocument() })
                if (dialog.ShowDialog(owner) == DialogResult.OK) dialog.Document.Print();
        }

        public DialogResult ExecutePrintPreviewDialog()
        {
            using (var dialog = new PrintPreviewDialog { Document = CreateDocument() })
                return dialog.ShowDialog(owner);
        }
    }

    /// <summary>
    /// Text editor control: it shows and edits its Source, keeps the caret Position (column, line) and the Selection,
    /// finds text, and hands the text to its Lexer (a parser) after edits.
    /// </summary>
    public class SyntaxEdit : UserControl
    {
        private readonly TextSource.TextSource innerTextSource = new TextSource.TextSource();
        private readonly RichTextBox textBox = new RichTextBox();
        private readonly System.Windows.Forms.Timer parseTimer = new System.Windows.Forms.Timer { Interval = 300 };
        private readonly IKeyList keyList;
        private ITextSource source;
        private ILexer lexer;
        private bool syncing;
        private int parsedTextLength;
        private SearchDialog searchDialog;

        public SyntaxEdit()
        {
            textBox.Dock = DockStyle.Fill;
            textBox.Multiline = true;
            textBox.WordWrap = false;
            textBox.AcceptsTab = true;
            textBox.DetectUrls = false;
            textBox.Font = new Font(FontFamily.GenericMonospace, 9.75f);
            textBox.TextChanged += TextBox_TextChanged;
            textBox.SelectionChanged += (s, e) =>
            {
                if (syncing || source == null) return;
                source.Position = Source.Lines.GetPositionFromCharIndex(textBox.SelectionStart);
                Selection.OnSelectionChanged();
            };
            textBox.KeyDown += TextBox_KeyDown;
            Controls.Add(textBox);
            Controls.Add(CodeCompletionHint);
            Selection = new Selection(this);
            Printing = new Printing(this);
            Painter = new Painter(textBox);
            keyList = CreateKeyList();
            DefaultMenu = CreateDefaultMenu();
            textBox.ContextMenuStrip = DefaultMenu;
            parseTimer.Tick += (s, e) =>
            {
                parseTimer.Stop();
                if (Lexer is ISyntaxParser parser)
                {
                    // Preparing again hands the current lines over in full before the parse.
                    parser.Prepare(Source.FileName, Lines, parser.SyntaxTree, false, PrepareReason.None);
                    parser.ReparseText(false, 0, int.MaxValue);
                }
            };
            Source = innerTextSource;
        }

        public event EventHandler<NotifyEventArgs> SourceStateChanged;
        public event EventHandler ModifiedChanged;

        internal TextBoxBase TextBox => textBox;

        public ITextSource InnerTextSource => innerTextSource;

        public virtual ITextSource Source
        {
            get => source;
            set
            {
                if (source == value) return;
                if (source != null) source.StateChanged -= Source_StateChanged;
                source = value ?? innerTextSource;
                source.StateChanged += Source_StateChanged;
                source.Lexer = lexer;
                ShowSource();
            }
        }

        public virtual ILexer Lexer
        {
            get => lexer;
            set
            {
                if (lexer is SyntaxParser oldParser) oldParser.Notified -= Parser_Notification;
                lexer = value;
                if (source != null) source.Lexer = value;
                parsedTextLength = source?.Text.Length ?? 0;
                if (value is ISyntaxParser parser)
                {
                    if (value is SyntaxParser p) p.Notified += Parser_Notification;
                    parser.Prepare(source?.FileName, source?.Lines, parser.SyntaxTree, false, PrepareReason.File);
                    parser.ReparseText(false, 0, int.MaxValue);
                }
                else if (value != null)
                {
                    value.Strings = source?.Lines;
                }
            }
        }

        public IStrings Lines => Source.Lines;
        public Selection Selection { get; }
        public Outlining Outlining { get; } = new Outlining();
        public Printing Printing { get; }
        public Painter Painter { get; }
        public CodeCompletionHint CodeCompletionHint { get; } = new CodeCompletionHint();
        public ContextMenuStrip DefaultMenu { get; }
        public bool HighlightReferences { get; set; }
        public bool HighlightSymbolReferences { get; set; }

        public SearchDialog SearchDialog
        {
            get => searchDialog ?? (searchDialog = new SearchDialog());
            set => searchDialog = value;
        }

        public override string Text
        {
            get => Source.Text;
            set => Source.Text = value;
        }

        public bool ReadOnly
        {
            get => Source.ReadOnly;
            set => Source.ReadOnly = value;
        }

        public bool Modified
        {
            get => Source.Modified;
            set => Source.Modified = value;
        }

        /// <summary>The caret as (column, line), both zero-based.</summary>
        public Point Position
        {
            get => Source.Lines.GetPositionFromCharIndex(textBox.SelectionStart);
            set
            {
                Source.Position = value;
                textBox.Select(Source.Lines.GetCharIndexFromPosition(value), 0);
                textBox.ScrollToCaret();
            }
        }

        protected virtual IKeyList CreateKeyList()
        {
            var keys = new KeyList();
            keys.Add(Keys.Control | Keys.F, (s, e) => DisplaySearchDialog());
            keys.Add(Keys.Control | Keys.H, (s, e) => DisplayReplaceDialog());
            keys.Add(Keys.Control | Keys.G, (s, e) => DisplayGotoLineDialog());
            keys.Add(Keys.Control | Keys.Z, (s, e) => Source.Undo(false));
            keys.Add(Keys.Control | Keys.Y, (s, e) => Source.Redo());
            keys.Add(Keys.Control | Keys.A, (s, e) => Selection.SelectAll());
            keys.Add(Keys.Control | Keys.L, (s, e) => DeleteLine(), -1);
            keys.Add(Keys.Insert, (s, e) => Source.Overwrite = !Source.Overwrite);
            keys.Add(Keys.Control | Keys.Space, (s, e) => ExecuteCodeCompletion(CodeCompletionType.ListMembers));
            return keys;
        }

        private ContextMenuStrip CreateDefaultMenu()
        {
            var menu = new ContextMenuStrip();
            menu.Items.Add("Undo", null, (s, e) => Source.Undo(false));
            menu.Items.Add("Redo", null, (s, e) => Source.Redo());
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Cut", null, (s, e) => Selection.Cut());
            menu.Items.Add("Copy", null, (s, e) => Selection.Copy());
            menu.Items.Add("Paste", null, (s, e) => Selection.Paste());
            menu.Items.Add("Delete", null, (s, e) => Selection.Delete());
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Select All", null, (s, e) => Selection.SelectAll());
            return menu;
        }

        private void TextBox_KeyDown(object sender, KeyEventArgs e)
        {
            OnKeyDown(e);
            if (e.Handled) return;
            var action = keyList.Find(e.KeyData, 0);
            if (action != null)
            {
                action(this, EventArgs.Empty);
                e.Handled = e.SuppressKeyPress = true;
            }
        }

        private void DeleteLine()
        {
            var p = Position;
            var lines = Source.Lines;
            if (Source.ReadOnly || lines.Count == 0) return;
            var list = lines.ToList();
            list.RemoveAt(p.Y);
            if (list.Count == 0) list.Add(string.Empty);
            (Source as TextSource.TextSource)?.Edit(string.Join(Environment.NewLine, list), new Point(0, Math.Min(p.Y, list.Count - 1)));
        }

        private void TextBox_TextChanged(object sender, EventArgs e)
        {
            if (syncing) return;
            var caret = textBox.SelectionStart;
            if (Source is TextSource.TextSource ts)
            {
                var probe = new StringList { Text = textBox.Text };
                ts.Edit(textBox.Text, probe.GetPositionFromCharIndex(caret));
            }
            else
            {
                Source.Text = textBox.Text;
            }
        }

        private void Source_StateChanged(object sender, NotifyEventArgs e)
        {
            if ((e.State & NotifyState.ModifiedText) != 0)
            {
                var text = Source.Text;
                if (textBox.Text != text) ShowSource();
                if (Lexer is SyntaxParser parser)
                {
                    // The parser is told that the whole text was replaced, then reparses after a pause in typing.
                    parser.OnTextChanged(new TextUndo { Start = 0, Len = parsedTextLength, Text = text });
                    parseTimer.Stop();
                    parseTimer.Start();
                }
                parsedTextLength = text.Length;
            }
            if ((e.State & NotifyState.ReadOnlyChanged) != 0) textBox.ReadOnly = Source.ReadOnly;
            if ((e.State & NotifyState.ModifiedChanged) != 0) ModifiedChanged?.Invoke(this, EventArgs.Empty);
            SourceStateChanged?.Invoke(this, e);
        }

        private void ShowSource()
        {
            syncing = true;
            try
            {
                textBox.Text = Source.Text;
                textBox.ReadOnly = Source.ReadOnly;
                textBox.Select(Source.Lines.GetCharIndexFromPosition(Source.Position), 0);
            }
            finally
            {
                syncing = false;
            }
        }

        private void Parser_Notification(object sender, EventArgs e)
        {
            if (e is CodeCompletionArgs completion)
            {
                if (InvokeRequired) BeginInvoke(new Action(() => ShowCompletion(completion)));
                else ShowCompletion(completion);
            }

            if (e is TextChangesEventArgs changes && changes.Changes != null)
            {
                Source.BeginUpdate(UpdateReason.Edit);
                foreach (var change in changes.Changes.Reverse())
                {
                    Source.Position = change.Position;
                    int length = Source.Lines.GetCharIndexFromPosition(change.EndPosition) - Source.Lines.GetCharIndexFromPosition(change.Position);
                    Source.DeleteBlock(length);
                    Source.InsertBlock(change.Text, false);
                }
                Source.EndUpdate();
            }
        }

        public bool InsertBlock(string text, bool select)
        {
            Source.Position = Position;
            return Source.InsertBlock(text, select);
        }

        public void MoveToLine(int line)
        {
            Position = new Point(0, Math.Max(0, Math.Min(line, Lines.Count - 1)));
        }

        public void MoveLineEnd()
        {
            var p = Position;
            Position = new Point(Lines.Count > p.Y ? Lines[p.Y].Length : 0, p.Y);
        }

        public void MakeVisible(Point position, bool centerLine)
        {
            textBox.Select(Lines.GetCharIndexFromPosition(position), 0);
            textBox.ScrollToCaret();
        }

        public int BeginUpdate()
        {
            textBox.SuspendLayout();
            return Source.BeginUpdate(UpdateReason.Other);
        }

        public int EndUpdate()
        {
            textBox.ResumeLayout();
            return Source.EndUpdate();
        }

        /// <summary>Finds text from the caret onward (wrapping round) and selects it.</summary>
        public bool Find(string text) => Find(text, SearchOptions.EntireScope);

        public bool Find(string text, SearchOptions options)
        {
            var position = Position;
            bool continueSearch = textBox.SelectionLength > 0;
            if (!Lines.Find(text, options, null, ref position, out int length, out _, continueSearch)) return false;
            int start = Lines.GetCharIndexFromPosition(position);
            textBox.Select(start, length);
            textBox.ScrollToCaret();
            return true;
        }

        /// <summary>Replaces every match of text; returns how many were replaced.</summary>
        public int ReplaceAll(string text, string replaceWith, SearchOptions options)
        {
            var position = Point.Empty;
            int count = 0;
            Source.BeginUpdate(UpdateReason.Edit);
            while (Lines.Find(text, options & ~SearchOptions.EntireScope, null, ref position, out int length, out _, false))
            {
                Source.Position = position;
                Source.DeleteBlock(length);
                Source.InsertBlock(replaceWith, false);
                position = Source.Position;
                count++;
            }
            Source.EndUpdate();
            return count;
        }

        public virtual string GetTextToSearchAtCursor()
        {
            if (textBox.SelectionLength > 0) return textBox.SelectedText;
            var text = textBox.Text;
            int start = textBox.SelectionStart, end = start;
            while (start > 0 && (char.IsLetterOrDigit(text[start - 1]) || text[start - 1] == '_')) start--;
            while (end < text.Length && (char.IsLetterOrDigit(text[end]) || text[end] == '_')) end++;
            return text.Substring(start, end - start);
        }

        public void DisplaySearchDialog() => SearchDialog.Execute(this, true, false);

        public void DisplayReplaceDialog() => SearchDialog.Execute(this, false, true);

        private void DisplayGotoLineDialog()
        {
            int line = Position.Y;
            if (GotoLineDialog.Execute(this, Lines.Count, ref line) == DialogResult.OK) MoveToLine(line);
        }

        // code completion
        public void ExecuteCodeCompletion(CodeCompletionType completionType)
        {
            var args = new CodeCompletionArgs();
            args.Init(completionType, Position);
            ExecuteCodeCompletion(args);
        }

        /// <summary>
        /// Asks the parser for completion data at the args' position and shows it as a hint when it asks to. A request
        /// that is not to run asynchronously runs without the window's synchronization context, so a parser that
        /// waits for its own tasks cannot block the window's thread; an asynchronous one reports back through Notify.
        /// </summary>
        public void ExecuteCodeCompletion(CodeCompletionArgs e)
        {
            if (!(Lexer is ISyntaxParser parser)) return;
            var p = e.StartPosition;
            var line = p.Y < Lines.Count ? Lines[p.Y] : string.Empty;
            var context = SynchronizationContext.Current;
            if (!e.AllowAsync) SynchronizationContext.SetSynchronizationContext(null);
            try
            {
                parser.CodeCompletion(line, null, p, e);
            }
            finally
            {
                SynchronizationContext.SetSynchronizationContext(context);
            }
            if (!e.AllowAsync) ShowCompletion(e);
        }

        private void ShowCompletion(CodeCompletionArgs e)
        {
            if (!e.NeedShow || e.Provider == null) return;
            var pt = textBox.GetPositionFromCharIndex(Lines.GetCharIndexFromPosition(e.StartPosition));
            pt.Y += Painter.FontHeight;
            ShowCodeCompletionHint(e.Provider, pt, e.StartPosition, e.EndPosition, e.DisplayPosition, false, true);
        }

        protected virtual void ShowCodeCompletionHint(ICodeCompletionProvider provider, Point pt, Point startPoint, Point endPoint, Point displayPoint,
            bool keepActive, bool acceptOnTab, ILexer lexer = null, ICustomPaint customPainter = null)
        {
            CodeCompletionHint.Provider = provider;
            CodeCompletionHint.Location = pt;
            CodeCompletionHint.Visible = !string.IsNullOrEmpty(CodeCompletionHint.Text);
            CodeCompletionHint.BringToFront();
        }

        // navigation, through the parser
        private ISyntaxParser Parser => Lexer as ISyntaxParser;

        public SymbolLocation FindDeclaration() => FindDeclaration(Position, false);

        public SymbolLocation FindDeclaration(Point position, bool includeNonSource = false) => Parser?.FindDeclaration(position, includeNonSource);

        public Task<SymbolLocation> FindDeclarationAsync() => FindDeclarationAsync(Position, false);

        public Task<SymbolLocation> FindDeclarationAsync(Point position, bool includeNonSource = false)
            => (Lexer as SyntaxParser)?.FindDeclarationAsync(position, CancellationToken.None) ?? Task.FromResult(FindDeclaration(position, includeNonSource));

        public int FindReferences(Point position, IRangeList references) => Parser?.FindReferences(position, references, false) ?? 0;

        public Task<int> FindReferencesAsync(Point position, IRangeList references)
            => (Lexer as SyntaxParser)?.FindReferencesAsync(position, references, false, CancellationToken.None) ?? Task.FromResult(0);

        public int FindImplementations(Point position, IRangeList references) => (Lexer as SyntaxParser)?.FindImplementations(position, references) ?? 0;

        public Task<int> FindImplementationsAsync(Point position, IRangeList references)
            => (Lexer as SyntaxParser)?.FindImplementationsAsync(position, references, true, CancellationToken.None) ?? Task.FromResult(0);

        /// <summary>Moves the caret to the declaration of the symbol at the caret, when it is in this text.</summary>
        public void JumpToDeclaration()
        {
            var location = FindDeclaration();
            if (location == null) return;
            if (string.IsNullOrEmpty(location.FileName) || string.Equals(location.FileName, Source.FileName, StringComparison.OrdinalIgnoreCase))
                Position = new Point(location.Column, location.Line);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                parseTimer.Dispose();
                if (source != null) source.StateChanged -= Source_StateChanged;
            }
            base.Dispose(disposing);
        }
    }
}
