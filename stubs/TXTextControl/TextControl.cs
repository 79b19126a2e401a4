// Stand-in for TX Text Control (not served): the word-processor control is a RichTextBox over the
// text model; the server control is the same model without a window. Loading, saving, paging,
// printing and PDF are done for real on plain text with fields; formatting dialogs are left out.
using System;
using System.ComponentModel;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace TXTextControl
{
    /// <summary>A document without a window, for documents made in the background.</summary>
    public class ServerTextControl : Component, IFormattedText
    {
        internal readonly TextDocument Doc = new TextDocument();

        public static Assembly EntryAssembly { get; set; }

        public ApplicationFieldCollection ApplicationFields => Doc.Body.ApplicationFields;
        public ImageCollection Images => Doc.Body.Images;
        public TextFrameCollection TextFrames => Doc.Body.TextFrames;
        public TextCharCollection TextChars => Doc.Body.TextChars;
        public FrameCollection Frames => new FrameCollection(Images, TextFrames);
        public BarcodeFrameCollection Barcodes { get; } = new BarcodeFrameCollection();
        public SectionCollection Sections => new SectionCollection(Doc);
        public Selection Selection { get => Doc.Body.Selection; set => Doc.Body.Selection = value; }
        public void Select(int start, int length) => Doc.Body.Selection = new Selection(start, length);
        public string Text { get => Doc.Body.Text; set => Doc.Body.Text = value; }

        public PageSize PageSize { get => Doc.PageSize; set => Doc.PageSize = value; }
        public PageMargins PageMargins { get => Doc.PageMargins; set => Doc.PageMargins = value; }
        public bool Landscape { get => Doc.Landscape; set => Doc.Landscape = value; }
        public void ResetPageSize() => Doc.PageSize = TextDocument.DefaultSize();
        public void ResetPageMargins() => Doc.PageMargins = TextDocument.DefaultMargins();
        public string FormattingPrinter { get; set; } = "";
        public bool IsHyphenationEnabled { get; set; }
        public int Pages => Doc.Layout().Count;
        public PageCollection GetPages() => new PageCollection(Doc);
        public VersionInfo GetVersionInfo() => new VersionInfo();

        /// <summary>
        /// Nothing is set up here and IsCreated is always true, so the control works without
        /// Create, whereas TX Text Control needs Create to be called before a ServerTextControl is
        /// used.
        /// </summary>
        public bool Create() => true;
        public bool IsCreated => true;

        public void Load(byte[] data, BinaryStreamType type) => Doc.Load(data, type, new LoadSettings());
        public void Load(byte[] data, BinaryStreamType type, LoadSettings settings) => Doc.Load(data, type, settings);
        public void Load(string fileName, StreamType type, LoadSettings settings) => Doc.Load(fileName, type, settings);
        public void Load(string buffer, StringStreamType type) => Doc.Load(Formats.FromString(buffer, type), type, new LoadSettings());
        public void Load(string buffer, StringStreamType type, LoadSettings settings) => Doc.Load(Formats.FromString(buffer, type), type, settings);

        public void Save(out byte[] data, BinaryStreamType type) => data = Doc.Save(type);
        /// <summary>
        /// The save settings are ignored by this overload and by the string overload below, so
        /// image resolution and image path have no effect, whereas TX Text Control applies them
        /// when saving.
        /// </summary>
        public void Save(out byte[] data, BinaryStreamType type, SaveSettings settings) => data = Doc.Save(type);
        public void Save(out string buffer, StringStreamType type) => buffer = Formats.ToText(Doc.Body, type);
        public void Save(out string buffer, StringStreamType type, SaveSettings settings) => buffer = Formats.ToText(Doc.Body, type);
        public void Save(string fileName, StreamType type, SaveSettings settings) => Doc.Save(fileName, type, settings);
        public void Save(Stream stream, StreamType type, SaveSettings settings) { var b = Doc.Save(type); stream.Write(b, 0, b.Length); }

        public void Print(PrintDocument document) => Doc.Print(document);
        public void Print(int page, PrintPageEventArgs e) => Doc.Draw(e.Graphics, page);
    }

    /// <summary>The word processor: typing goes to the model, and the model's changes are shown.</summary>
    public class TextControl : RichTextBox, IFormattedText
    {
        internal readonly TextDocument Doc = new TextDocument();
        private bool syncing;

        public TextControl()
        {
            Doc.Body.Changed += () => { if (!syncing) { syncing = true; base.Text = Doc.Body.Text; syncing = false; OnChanged(); } };
            Doc.HeadersAndFooters.ActiveChanged += (before, now) =>
            {
                if (before != null) HeaderFooterDeactivated?.Invoke(this, new HeaderFooterEventArgs(before));
                if (now != null) HeaderFooterActivated?.Invoke(this, new HeaderFooterEventArgs(now));
            };
        }

        public static Assembly EntryAssembly { get; set; }

        public ApplicationFieldCollection ApplicationFields => Doc.Body.ApplicationFields;
        public ImageCollection Images => Doc.Body.Images;
        public TextFrameCollection TextFrames => Doc.Body.TextFrames;
        public TextCharCollection TextChars => Doc.Body.TextChars;
        public FrameCollection Frames => new FrameCollection(Images, TextFrames);
        public BarcodeFrameCollection Barcodes { get; } = new BarcodeFrameCollection();
        public HeaderFooterCollection HeadersAndFooters => Doc.HeadersAndFooters;
        public SectionCollection Sections => new SectionCollection(Doc);
        public TableCollection Tables { get; } = new TableCollection();
        public LinkCollection<DocumentTarget> DocumentTargets { get; } = new LinkCollection<DocumentTarget>();
        public LinkCollection<DocumentLink> DocumentLinks { get; } = new LinkCollection<DocumentLink>();
        public LinkCollection<HypertextLink> HypertextLinks { get; } = new LinkCollection<HypertextLink>();

        public Selection Selection
        {
            get => Doc.Body.Selection;
            set { Doc.Body.Selection = value; SyncSelection(); }
        }

        public new void Select(int start, int length) { Doc.Body.Selection = new Selection(start, length); SyncSelection(); }

        private void SyncSelection()
        {
            syncing = true;
            base.Select(Doc.Body.Selection.Start, Doc.Body.Selection.Length);
            syncing = false;
        }

        protected override void OnSelectionChanged(EventArgs e)
        {
            base.OnSelectionChanged(e);
            if (!syncing) { Doc.Body.Selection = new Selection(SelectionStart, SelectionLength); InputPositionChanged?.Invoke(this, e); }
        }

        /// <summary>Typing changes the model where the text differs, so fields keep their places.</summary>
        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);
            if (syncing) return;
            string before = Doc.Body.Text, now = base.Text;
            var prefix = 0;
            while (prefix < before.Length && prefix < now.Length && before[prefix] == now[prefix]) prefix++;
            var suffix = 0;
            while (suffix < before.Length - prefix && suffix < now.Length - prefix && before[before.Length - 1 - suffix] == now[now.Length - 1 - suffix]) suffix++;
            syncing = true;
            Doc.Body.Replace(prefix, before.Length - prefix - suffix, now.Substring(prefix, now.Length - prefix - suffix));
            syncing = false;
            OnChanged();
        }

        private void OnChanged() => Changed?.Invoke(this, EventArgs.Empty);

        public PageSize PageSize { get => Doc.PageSize; set => Doc.PageSize = value; }
        public PageMargins PageMargins { get => Doc.PageMargins; set => Doc.PageMargins = value; }
        public bool Landscape { get => Doc.Landscape; set => Doc.Landscape = value; }
        public void ResetPageSize() => Doc.PageSize = TextDocument.DefaultSize();
        public void ResetPageMargins() => Doc.PageMargins = TextDocument.DefaultMargins();
        public string FormattingPrinter { get; set; } = "";
        public bool IsHyphenationEnabled { get; set; }
        public bool AllowUndo { get; set; } = true;
        public int Pages => Doc.Layout().Count;
        public PageCollection GetPages() => new PageCollection(Doc);

        public new int ZoomFactor { get => (int)Math.Round(base.ZoomFactor * 100); set => base.ZoomFactor = value / 100f; }
        public ViewMode ViewMode { get; set; } = ViewMode.PageView;
        public bool DocumentTargetMarkers { get; set; }
        public bool TextFrameMarkerLines { get; set; }
        public HeaderFooterActivationStyle HeaderFooterActivationStyle { get; set; }
        public ButtonBar ButtonBar { get; set; }
        public RulerBar RulerBar { get; set; }
        public RulerBar VerticalRulerBar { get; set; }
        public StatusBar StatusBar { get; set; }
        public Proofing.TXSpellChecker SpellChecker { get; set; }
        public bool IsSpellCheckingEnabled { get; set; }
        public bool CanCopy => SelectionLength > 0;
        public new bool CanPaste => Clipboard.ContainsText();

        public void ResetContents() { Doc.Clear(); Tables.Items.Clear(); ResetPageSize(); ResetPageMargins(); }

        public void Load(byte[] data, BinaryStreamType type) => Doc.Load(data, type, new LoadSettings());
        public void Load(byte[] data, BinaryStreamType type, LoadSettings settings) => Doc.Load(data, type, settings);
        public void Load(string fileName, StreamType type, LoadSettings settings) => Doc.Load(fileName, type, settings);
        public void Load(string buffer, StringStreamType type, LoadSettings settings) => Doc.Load(Formats.FromString(buffer, type), type, settings);

        /// <summary>Asks for a file and loads it.</summary>
        public void Load(StreamType types, LoadSettings settings)
        {
            using (var dlg = new OpenFileDialog { Filter = Filter(types) })
                if (dlg.ShowDialog() == DialogResult.OK) Doc.Load(dlg.FileName, Kind(dlg.FileName, types), settings);
        }

        /// <summary>Asks for a file and appends its text at the end.</summary>
        public void Append(StreamType types, LoadSettings settings, AppendSettings appendSettings)
        {
            using (var dlg = new OpenFileDialog { Filter = Filter(types) })
            {
                if (dlg.ShowDialog() != DialogResult.OK) return;
                var part = new TextDocument();
                part.Load(dlg.FileName, Kind(dlg.FileName, types), settings);
                // The append settings are ignored, so a line break always goes before the added
                // text and only its plain text comes over, whereas TX Text Control follows the
                // settings, such as a new paragraph or a new section, and keeps the loaded
                // formatting.
                Doc.Body.Replace(Doc.Body.Buffer.Length, 0, "\n" + part.Body.Text);
            }
        }

        /// <summary>
        /// The save settings are ignored here as well, unlike TX Text Control.
        /// </summary>
        public void Save(out byte[] data, BinaryStreamType type, SaveSettings settings) => data = Doc.Save(type);
        public void Save(out string buffer, StringStreamType type, SaveSettings settings) => buffer = Formats.ToText(Doc.Body, type);
        public void Save(string fileName, StreamType type, SaveSettings settings) => Doc.Save(fileName, type, settings);
        public void Save(Stream stream, StreamType type, SaveSettings settings) { var b = Doc.Save(type); stream.Write(b, 0, b.Length); }

        /// <summary>Asks for a file name and saves to it.</summary>
        public void Save(StreamType types, SaveSettings settings)
        {
            using (var dlg = new SaveFileDialog { Filter = Filter(types) })
                if (dlg.ShowDialog() == DialogResult.OK) Doc.Save(dlg.FileName, Kind(dlg.FileName, types), settings);
        }

        private static string Filter(StreamType types) => string.Join("|", Enum.GetValues(typeof(StreamType)).Cast<StreamType>()
            .Where(t => types.HasFlag(t)).Select(t => $"{t}|*.{Extension(t)}"));

        private static string Extension(StreamType t) => t == StreamType.WordprocessingML ? "docx" : t == StreamType.MSWord ? "doc" : t == StreamType.RichTextFormat ? "rtf"
            : t == StreamType.HTMLFormat ? "htm*" : t == StreamType.AdobePDF || t == StreamType.AdobePDFA ? "pdf" : t == StreamType.InternalUnicodeFormat ? "tx" : "txt";

        private static StreamType Kind(string fileName, StreamType types) => Enum.GetValues(typeof(StreamType)).Cast<StreamType>()
            .FirstOrDefault(t => types.HasFlag(t) && fileName.EndsWith("." + Extension(t).TrimEnd('*'), StringComparison.OrdinalIgnoreCase));

        public void Print(PrintDocument document) => Doc.Print(document);
        public void Print(int page, PrintPageEventArgs e) => Doc.Draw(e.Graphics, page);
        public void Print(string documentName) => Doc.Print(new PrintDocument { DocumentName = documentName });
        public void PrintPreview(string documentName)
        {
            var document = new PrintDocument { DocumentName = documentName };
            var page = 0;
            document.BeginPrint += (s, e) => page = 0;
            document.PrintPage += (s, e) => { Doc.Draw(e.Graphics, ++page); e.HasMorePages = page < Pages; };
            using (var dlg = new PrintPreviewDialog { Document = document }) dlg.ShowDialog();
        }

        // editing commands that have no dialog of their own here
        public void Find() { }
        /// <summary>
        /// Replace, like Find, shows nothing here, while TX Text Control opens its built-in dialog
        /// for each.
        /// </summary>
        public void Replace() { }
        public DialogResult FontDialog()
        {
            using (var dlg = new System.Windows.Forms.FontDialog { Font = SelectionFont ?? Font })
            {
                var r = dlg.ShowDialog();
                if (r == DialogResult.OK) SelectionFont = dlg.Font;
                return r;
            }
        }
        /// <summary>
        /// These dialogs are never shown and Cancel always comes back, while TX Text Control opens
        /// its built-in dialog for each and returns the user's choice.
        /// </summary>
        public DialogResult ParagraphFormatDialog() => DialogResult.Cancel;
        public DialogResult ListFormatDialog() => DialogResult.Cancel;
        public DialogResult SectionFormatDialog(int tab = 0) => DialogResult.Cancel;
        public DialogResult TableFormatDialog() => DialogResult.Cancel;
        public DialogResult ImageAttributesDialog() => DialogResult.Cancel;
        public DialogResult TextFrameAttributesDialog() => DialogResult.Cancel;
        public DialogResult TabDialog() => DialogResult.Cancel;
        public DialogResult FormattingStylesDialog() => DialogResult.Cancel;
        public DialogResult SpellCheckDialog() => DialogResult.Cancel;

        public event EventHandler Changed;
        public event EventHandler InputPositionChanged;
        /// <summary>
        /// The link and right-click events are never raised here, while TX Text Control raises them
        /// when the user clicks links or right-clicks images and text frames.
        /// </summary>
        public event EventHandler<DocumentLinkEventArgs> DocumentLinkClicked;
        public event EventHandler<HypertextLinkEventArgs> HypertextLinkClicked;
        public event EventHandler<HeaderFooterEventArgs> HeaderFooterActivated;
        public event EventHandler<HeaderFooterEventArgs> HeaderFooterDeactivated;
        public event EventHandler<ImageEventArgs> ImageRightClicked;
        public event EventHandler<TextFrameEventArgs> TextFrameRightClicked;
    }
}
