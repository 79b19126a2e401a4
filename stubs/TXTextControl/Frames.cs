// Stand-in for TX Text Control (not served): headers and footers, sections, frames, images,
// tables, links and targets of a document.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace TXTextControl
{
    public class HeaderFooter : TextPart
    {
        private readonly HeaderFooterCollection owner;
        internal HeaderFooter(HeaderFooterCollection owner, HeaderFooterType type) { this.owner = owner; Type = type; }
        public HeaderFooterType Type { get; }
        /// <summary>Makes this header or footer the part that takes input.</summary>
        public void Activate() => owner.Activate(this);
    }

    public class HeaderFooterCollection : IEnumerable
    {
        internal readonly List<HeaderFooter> Items = new List<HeaderFooter>();
        private HeaderFooter active;
        /// <summary>The header or footer that was active, and the one that is now.</summary>
        internal event Action<HeaderFooter, HeaderFooter> ActiveChanged;
        internal void Activate(HeaderFooter headerFooter)
        {
            var before = active;
            active = headerFooter;
            if (before != headerFooter) ActiveChanged?.Invoke(before, headerFooter);
        }
        public int Count => Items.Count;
        public HeaderFooter GetItem(HeaderFooterType type) => Items.FirstOrDefault(h => h.Type == type);
        public HeaderFooter Add(HeaderFooterType type) { var h = GetItem(type); if (h == null) Items.Add(h = new HeaderFooter(this, type)); return h; }
        public void Remove(HeaderFooterType type)
        {
            if (active?.Type == type) Activate(null);
            Items.RemoveAll(h => h.Type == type);
        }
        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    /// <summary>The stand-in keeps one section, which holds the document's headers and footers.</summary>
    public class Section
    {
        internal Section(TextDocument doc) { HeadersAndFooters = doc.HeadersAndFooters; Number = 1; }
        public HeaderFooterCollection HeadersAndFooters { get; }
        public int Number { get; }
    }

    public class SectionCollection : IEnumerable
    {
        private readonly Section section;
        internal SectionCollection(TextDocument doc) { section = new Section(doc); }
        public int Count => 1;
        public Section GetItem() => section;
        /// <summary>
        /// The number is ignored and the one section always comes back, while TX Text Control
        /// returns the section with that number.
        /// </summary>
        public Section GetItem(int number) => section;
        public IEnumerator GetEnumerator() => new[] { section }.GetEnumerator();
    }

    public class FrameBase
    {
        public Size Size { get; set; }
        public Point Location { get; set; }
        public string Name { get; set; }
        public int ID { get; set; }
    }

    public class FrameBaseCollection : IEnumerable
    {
        internal readonly List<FrameBase> Items = new List<FrameBase>();
        internal FrameBase Current;
        public int Count => Items.Count;
        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
        internal void Clear() => Items.Clear();
        protected bool AddFrame(FrameBase frame) { Items.Add(frame); Current = frame; return true; }
        public bool Remove(FrameBase frame) => Items.Remove(frame);
    }

    public class BarcodeFrameCollection : FrameBaseCollection
    {
        public bool Add(DataVisualization.BarcodeFrame frame, HorizontalAlignment alignment, int textPosition, TextFrameInsertionMode mode) => AddFrame(frame);
    }

    public class FrameCollection : FrameBaseCollection
    {
        internal FrameCollection(params FrameBaseCollection[] parts) { foreach (var p in parts) Items.AddRange(p.Items); }
    }

    public class Image : FrameBase
    {
        public Image() { }
        public Image(System.Drawing.Image image) { Picture = image; Size = image.Size; }
        public System.Drawing.Image Picture { get; set; }
        public string FileName { get; set; }
        public string ExportFileName { get; set; }
        public int ExportFilterIndex { get; set; }
        public int ExportMaxResolution { get; set; }
        public int FilterIndex { get; set; }
        public ImageSaveMode SaveMode { get; set; }
    }

    public class ImageCollection : FrameBaseCollection
    {
        public Image GetItem() => Current as Image;
        /// <summary>
        /// Alignment, text position and insertion mode are ignored, so the image only joins the
        /// list and becomes current, whereas TX Text Control places it in the text at that
        /// position.
        /// </summary>
        public bool Add(Image image, HorizontalAlignment alignment, int textPosition, ImageInsertionMode mode) => AddFrame(image);
    }

    public class TextFrame : FrameBase, IFormattedText
    {
        private readonly TextPart text = new TextPart();
        public TextFrame(Size size) { Size = size; }
        public ApplicationFieldCollection ApplicationFields => text.ApplicationFields;
        public Selection Selection { get => text.Selection; set => text.Selection = value; }
        public TextCharCollection TextChars => text.TextChars;
        public ImageCollection Images => text.Images;
        public TextFrameCollection TextFrames => text.TextFrames;
        public string Text { get => text.Text; set => text.Text = value; }
    }

    public class TextFrameCollection : FrameBaseCollection
    {
        public TextFrame GetItem() => Current as TextFrame;
        public bool Add(TextFrame frame, HorizontalAlignment alignment, int textPosition, TextFrameInsertionMode mode) => AddFrame(frame);
        public void DeactivateItem() => Current = null;
    }

    public class Table
    {
        public int ID { get; set; }
        public TableRowCollection Rows { get; } = new TableRowCollection();
        public TableColumnCollection Columns { get; } = new TableColumnCollection();
        public TableCellCollection Cells { get; } = new TableCellCollection();
        public bool CanSplit => Rows.Count > 1;
        /// <summary>
        /// Split and Select do nothing here, while TX Text Control splits the table at the input
        /// position and selects the whole table.
        /// </summary>
        public void Split(TableAddPosition position) { }
        public void Select() { }
    }

    public class TableRow { public void Select() { } }
    public class TableCell { public void Select() { } public string Text { get; set; } }
    public class TableColumn { }

    public class TableRowCollection : IEnumerable
    {
        internal readonly List<TableRow> Items = new List<TableRow>();
        public int Count => Items.Count;
        public bool CanAdd => true;
        public bool CanRemove => Items.Count > 0;
        public TableRow GetItem() => Items.LastOrDefault();
        /// <summary>
        /// The position is ignored, so rows are always appended at the end and get no cells, while
        /// TX Text Control adds them before or after the row at the input position.
        /// </summary>
        public void Add(TableAddPosition position, int count) { for (var i = 0; i < count; i++) Items.Add(new TableRow()); }
        public void Remove() { if (Items.Count > 0) Items.RemoveAt(Items.Count - 1); }
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class TableColumnCollection : IEnumerable
    {
        internal readonly List<TableColumn> Items = new List<TableColumn>();
        public int Count => Items.Count;
        public bool CanAdd => true;
        public bool CanRemove => Items.Count > 0;
        public void Add(TableAddPosition position) => Items.Add(new TableColumn());
        public void Remove() { if (Items.Count > 0) Items.RemoveAt(Items.Count - 1); }
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class TableCellCollection : IEnumerable
    {
        internal readonly List<TableCell> Items = new List<TableCell>();
        public TableCell GetItem() => Items.LastOrDefault();
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class TableCollection : IEnumerable
    {
        internal readonly List<Table> Items = new List<Table>();
        public bool GridLines { get; set; } = true;
        public bool CanAdd => true;
        /// <summary>
        /// Gives the last table added, not the table at the input position as TX Text Control does.
        /// </summary>
        public Table GetItem() => Items.LastOrDefault();
        public Table GetItem(int id) => Items.FirstOrDefault(t => t.ID == id);
        public bool Add(int rows, int columns, int id)
        {
            // This always succeeds and puts no table into the text, unlike TX Text Control, which
            // inserts the table at the input position and returns false when it cannot.
            var t = new Table { ID = id };
            t.Rows.Add(TableAddPosition.After, rows);
            for (var i = 0; i < columns; i++) t.Columns.Add(TableAddPosition.After);
            for (var i = 0; i < rows * columns; i++) t.Cells.Items.Add(new TableCell());
            Items.Add(t);
            return true;
        }
        public void Remove() { if (Items.Count > 0) Items.RemoveAt(Items.Count - 1); }
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class DocumentTarget
    {
        public DocumentTarget(string name) { Name = name; }
        public string Name { get; set; }
    }

    public class DocumentLink : TextField
    {
        public DocumentLink(string text, DocumentTarget target) { Text = text; DocumentTarget = target; }
        public DocumentTarget DocumentTarget { get; set; }
    }

    public class HypertextLink : TextField
    {
        public HypertextLink(string text, string target) { Text = text; Target = target; }
        public string Target { get; set; }
    }

    /// <summary>Targets, document links or hypertext links of a document.</summary>
    public class LinkCollection<T> : IEnumerable where T : class
    {
        internal readonly List<T> Items = new List<T>();
        public bool CanAdd => true;
        public int Count => Items.Count;
        public T GetItem() => Items.LastOrDefault();
        public bool Add(T item) { Items.Add(item); return true; }
        public bool Remove(T item) => Items.Remove(item);
        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }
}
