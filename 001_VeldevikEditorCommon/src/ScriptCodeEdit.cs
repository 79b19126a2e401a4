using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Veldevik.Common;
using Veldevik.Editor.TextSource;
using Veldevik.Syntax;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Lexer;

#pragma warning disable SA1512
#pragma warning disable SA1513
#pragma warning disable SA1515
#pragma warning disable SA1623
namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Syntax editor suitable for editing scripts. Supports Undo/Redo.
    /// Provides syntax highlighting, code completion, outlining.
    /// </summary>
    [ToolboxItem(false)]
    [DesignerCategory("Code")]
    public class ScriptCodeEdit : SyntaxEdit, IScriptEdit, IControl
    {
        static ScriptCodeEdit()
        {
            // Parsers starts empty, so until entries are added only XML and RESX files get a
            // parser. The dictionary uses default case-sensitive keys.
            Parsers = new Dictionary<string, Type>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ScriptCodeEdit"/> class.
        /// </summary>
        public ScriptCodeEdit()
        {
            SourceStateChanged += OnSourceStateChanged;
            // Caret moves change the position text, so selection changes also raise StatusChanged.
            Selection!.SelectionChanged += OnSelectionChanged;
            Outlining.AllowOutlining = true;
            HighlightSymbolReferences = true;
            HighlightReferences = true;
            Lines.UseSpaces = true;
        }

        // ===
        // public properties
        // ===

        /// <summary>
        /// Gets or sets dictionary of parser types.
        /// </summary>
        /// <remarks>
        /// This dictionary maps the following file extensions to the lexer types:
        /// <include file='../Help/RuleParser.xml' path='Help/File[@name="ExtensionParser"]/*' />
        /// <para>Defaults to empty dictionary.</para>
        /// </remarks>
        /// <value>
        /// Dictionary of parser types.
        /// </value>
        public static IDictionary<string, Type> Parsers { get; private set; }

        /// <summary>
        /// Gets or sets function that create instances of parsers
        /// with IDE specific fiel properties from <see cref="Parsers"/> dictionary.
        /// </summary>
        /// <value>
        /// Parser create function. Defaults to null.
        /// </value>
        public static CreateParserFunc CreateParserFunc { get; set; }

        /// <inheritdoc cref="IScriptEdit.StatusChanged"/>
        public event EventHandler? StatusChanged;

        /// <inheritdoc cref="IScriptEdit.ParserChanged"/>
        public event EventHandler? ParserChanged;

        /// <inheritdoc cref="IScriptEdit.TextChanged"/>
        public event EventHandler? TextChanged;

        /// <inheritdoc/>
        public override ITextSource? Source
        {
            get => base.Source;
            set
            {
                ITextSource? oldSource = base.Source;
                // The lexer is released only when leaving the inner text source for a different
                // one. Switching between other sources keeps the current lexer, and assigning the
                // same source again does nothing here.
                if (oldSource == InnerTextSource && oldSource != value)
                {
                    ReleaseLexer();
                }

                base.Source = value;
                // A new lexer is chosen only when none is attached, so a lexer kept from the
                // previous source survives the switch.
                if (Lexer == null && value != null)
                    UpdateLexer();
            }
        }

        /// <inheritdoc cref="IScriptEdit.FileName"/>
        [DefaultValue("")]
        [Browsable(false)]
        public string FileName
        {
            get
            {
                // An empty string rather than null is returned when no source is attached.
                if (Source == null)
                    return string.Empty;
                return Source.FileName;
            }

            set
            {
                // With no Source attached, the new name is not stored and FileName stays empty.
                if (FileName == value)
                    return;
                if (Source != null)
                {
                    Source.FileName = value;
                    UpdateLexer();
                }
            }
        }

        /// <inheritdoc cref="IScriptEdit.CurrentLine"/>
        [Browsable(false)]
        public int CurrentLine =>
            Position.Y;

        /// <inheritdoc cref="IScriptEdit.CurrentChar"/>
        [Browsable(false)]
        public int CurrentChar =>
            Position.X;

        /// <inheritdoc cref="IScriptEdit.StatusText"/>
        [Obsolete("Use Status instead.")]
        [Browsable(false)]
        public string[] StatusText
        {
            get
            {
                var status = Status;
                // The array order is fixed as position, modified, overwrite.
                return new[] { status.Position, status.Modified, status.Overwrite };
            }
        }

        /// <inheritdoc cref="IScriptEdit.Status"/>
        public ScriptCodeEditStatus Status => new(
                    string.Format(StringConsts.StatusText, Position.Y + 1, Position.X + 1),
                    Source!.ReadOnly ? StringConsts.StatusReadOnly
                        : Source.Modified ? StringConsts.StatusModified : string.Empty,
                    Source.Overwrite ? StringConsts.StatusOverwrite : string.Empty);

        /// <inheritdoc cref="IScriptEdit.CanCut"/>
        [Browsable(false)]
        public bool CanCut => Selection != null && Selection.CanCut();

        /// <inheritdoc cref="IScriptEdit.CanCopy"/>
        [Browsable(false)]
        public bool CanCopy => Selection != null && Selection.CanCopy();

        /// <inheritdoc cref="IScriptEdit.CanPaste"/>
        [Browsable(false)]
        public bool CanPaste => Selection != null && Selection.CanPaste();

        /// <inheritdoc cref="IScriptEdit.CanDelete"/>
        [Browsable(false)]
        public bool CanDelete => Selection != null && Selection.CanDelete();

        /// <inheritdoc cref="IScriptEdit.CanUndo"/>
        [Browsable(false)]
        public bool CanUndo => Source != null && Source.CanUndo();

        /// <inheritdoc cref="IScriptEdit.CanRedo"/>
        [Browsable(false)]
        public bool CanRedo => Source != null && Source.CanRedo();

        /// <inheritdoc/>
        public override ILexer? Lexer
        {
            get => base.Lexer;
            set
            {
                // ParserChanged is raised only on an actual change, so assigning the same lexer is
                // silent.
                if (Lexer != value)
                {
                    base.Lexer = value;
                    OnParserChanged();
                }
            }
        }

        // ===
        // public methods
        // ===
        /// <inheritdoc cref="IScriptEdit.Cut"/>
        public void Cut()
        {
            Selection!.Cut();
        }

        /// <inheritdoc cref="IScriptEdit.Copy"/>
        public void Copy()
        {
            Selection!.Copy();
        }

        /// <inheritdoc cref="IScriptEdit.Paste"/>
        public void Paste()
        {
            Selection!.Paste();
        }

        /// <inheritdoc cref="IScriptEdit.Delete"/>
        public void Delete()
        {
            Selection!.DeleteRight();
        }

        /// <inheritdoc cref="IScriptEdit.SelectAll"/>
        public void SelectAll()
        {
            Selection!.SelectAll();
        }

        /// <inheritdoc cref="IScriptEdit.DeselectAll"/>
        public void DeselectAll()
        {
            Selection!.Clear();
        }

        /// <inheritdoc cref="IScriptEdit.SelectWord"/>
        public void SelectWord()
        {
            Selection!.SelectWord();
        }

        /// <inheritdoc cref="IScriptEdit.Undo"/>
        public void Undo()
        {
            Source!.Undo(false);
        }

        /// <inheritdoc cref="IScriptEdit.Redo"/>
        public void Redo()
        {
            Source!.Redo();
        }

        /// <inheritdoc cref="IScriptEdit.SaveFile"/>
        public void SaveFile(string fileName)
        {
            Source!.SaveFile(fileName);
        }

        /// <inheritdoc cref="IScriptEdit.LoadFile"/>
        public void LoadFile(string fileName)
        {
            // FileName is set first so that UpdateLexer picks the parser from the new extension
            // before the lines load. If the name is unchanged, the existing lexer is kept.
            FileName = fileName;
            Source!.Lines.LoadFile(fileName);
            var parser = Lexer as ISyntaxParser;
            // Prepare runs after loading so the parser sees the loaded lines.
            parser?.Prepare(fileName, Lines, PrepareReason.File);
        }

        /// <inheritdoc cref="IScriptEdit.Search"/>
        public void Search()
        {
            SearchDialog.Execute(this);
        }

        /// <inheritdoc cref="IScriptEdit.Replace"/>
        public void Replace()
        {
            SearchDialog.Execute(this, false, true);
        }

        /// <inheritdoc cref="IScriptEdit.GotoLine"/>
        public void GotoLine()
        {
            int lineIndex = Position.Y;
            // The dialog starts at the current line, and the caret moves only on OK.
            if (GotoLineDialog.Execute(this, Lines.Count, ref lineIndex) == DialogResult.OK)
            {
                MoveToLine(lineIndex);
            }
        }

        /// <inheritdoc cref="IScriptEdit.Print"/>
        public void Print()
        {
            Printing.Print();
        }

        /// <inheritdoc cref="IScriptEdit.PrintPreview"/>
        public void PrintPreview()
        {
            Printing.ExecutePrintPreviewDialog();
        }

        /// <inheritdoc cref="IScriptEdit.GetSymbolAtCursor"/>
        public string GetSymbolAtCursor()
        {
            var cca = new CodeCompletionArgs();
            cca.Init(CodeCompletionType.Declaration, Position);
            cca.ToolTip = true;
            // A zero interval with no async run and no notification makes the lookup finish before
            // the provider is read below.
            cca.Interval = 0;
            cca.Notify = false;
            cca.AllowAsync = false;
            ExecuteCodeCompletion(cca);
            var prov = cca.Provider as IQuickInfo;
            // An empty string is returned when no quick-info provider answered.
            if (prov == null)
                return string.Empty;
            return prov.Symbol!;
        }

        /// <inheritdoc cref="IScriptEdit.GetSymbolAt"/>
        public object? GetSymbolAt(Point position)
        {
            var parser = Lexer as ISyntaxParser;
            var location = parser?.FindDeclaration(position, true);
            // This is null when the lexer is not a syntax parser or no declaration is found at the
            // position.
            return location?.Symbol;
        }

        /// <inheritdoc cref="IScriptEdit.UpdateSyntax"/>
        public void UpdateSyntax()
        {
            var parser = Lexer as ISyntaxParser;
            // The range 0 to int.MaxValue reparses the whole text. Without a syntax parser nothing
            // happens.
            parser?.ReparseText(false, 0, int.MaxValue);
        }

        /// <inheritdoc cref="IScriptEdit.GetLine"/>
        public string GetLine(int index)
        {
            return Lines[index];
        }

        /// <summary>
        /// Releases the unmanaged resources used by the control and its child controls
        /// and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing"><c>true</c> if all managed and unmanaged
        /// resources used by the <see cref="ScriptCodeEdit"/> component should be
        /// released; <c>false</c> if only unmanaged resources should be released.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (Lexer is IDisposable disposable)
                {
                    disposable.Dispose();
                    // Going through the Lexer setter raises ParserChanged during disposal.
                    Lexer = null;
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Handles the selection change and raises the <see cref="StatusChanged"/> event.
        /// </summary>
        /// <param name="sender">
        /// The source of the event.
        /// </param>
        /// <param name="e">
        /// A <see cref="EventArgs"/> event data.
        /// </param>
        protected void OnSelectionChanged(object? sender, EventArgs e)
        {
            StatusChanged?.Invoke(this, e);
        }

        /// <summary>
        /// Handles the <see cref="SyntaxEdit.SourceStateChanged"/> event.
        /// </summary>
        /// <param name="sender">
        /// The source of the event.
        /// </param>
        /// <param name="e">
        /// A <see cref="NotifyEventArgs"/> event data.
        /// </param>
        protected void OnSourceStateChanged(object? sender, NotifyEventArgs e)
        {
            // TextChanged is raised only for text edits, while StatusChanged is raised for every
            // source state change, e.g. overwrite or read-only.
            if ((e.State & NotifyState.ModifiedText) != 0)
            {
                TextChanged?.Invoke(this, e);
            }

            StatusChanged?.Invoke(this, e);
        }

        /// <summary>
        /// Raises the <see cref="ParserChanged"/> event.
        /// </summary>
        protected virtual void OnParserChanged()
        {
            ParserChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Releases <see cref="SyntaxEdit.Lexer"/> parser.
        /// </summary>
        protected virtual void ReleaseLexer()
        {
            var oldLexer = Lexer as IDisposable;
            // The lexer is detached before it is disposed, so ParserChanged fires while the old
            // instance is still usable.
            Lexer = null;
            if (oldLexer != null)
            {
                oldLexer.Dispose();
            }
        }

        /// <summary>
        /// Updates <see cref="SyntaxEdit.Lexer"/> parser.
        /// </summary>
        protected virtual void UpdateLexer()
        {
            // Releasing first means an unknown extension leaves Lexer null and never keeps the
            // previous parser.
            ReleaseLexer();
            // Extensions are lower-cased before lookup, e.g. "Main.XML" gives ".xml", so Parsers
            // keys must be lower-case and include the dot. An empty FileName gives an empty
            // extension and no parser.
            string ext = Path.GetExtension(FileName).ToLower();
            // XML and RESX are matched before Parsers, so entries for these keys in Parsers are
            // never used.
            if (ext == ".xml" || ext == ".resx")
            {
                Lexer = new XmlParser();
            }
            else
            {
                if (Parsers.TryGetValue(ext, out var type))
                {
                    // When set, CreateParserFunc takes over creation from Activator for every type
                    // found in Parsers.
                    if (CreateParserFunc != null)
                    {
                        Lexer = CreateParserFunc(type);
                    }
                    else
                    {
                        // This needs a public parameterless constructor. A type that is not an
                        // ILexer yields null.
                        Lexer = Activator.CreateInstance(type) as ILexer;
                    }
                }
            }

            if (Lexer is ISyntaxParser parser)
                parser.FileName = FileName;
        }

        ContextMenuStrip IScriptEdit.DefaultMenu => DefaultMenu!;
    }
}
