// Stand-in for GrapeCity ActiveReports (not served): the pages a report run produces, what is
// drawn on them, their printing through System.Drawing.Printing, fonts, paper and data fields.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;

namespace GrapeCity.ActiveReports.Document.Section
{
    public enum WrapMode { NoWrap = 0, WordWrap = 1, CharWrap = 2 }
    public enum TextAlignment { Left = 0, Right = 1, Center = 2, Justify = 3 }
    public enum SectionType { ReportHeader = 0, PageHeader = 1, GroupHeader = 2, Detail = 3, GroupFooter = 4, PageFooter = 5, ReportFooter = 6 }
    public enum PageOrientation { Default = 0, Portrait = 1, Landscape = 2 }

    /// <summary>Something drawn on a page, in inches from the page's corner.</summary>
    public abstract class CanvasItem
    {
        protected CanvasItem(RectangleF bounds) { Bounds = bounds; }
        public RectangleF Bounds { get; protected set; }
        internal abstract CanvasItem Offset(float x, float y);
    }

    public class TextItem : CanvasItem
    {
        public TextItem(string text, RectangleF bounds, Drawing.Font font, TextAlignment alignment) : base(bounds) { Text = text; Font = font; Alignment = alignment; }
        public string Text { get; }
        public Drawing.Font Font { get; }
        public TextAlignment Alignment { get; }
        internal override CanvasItem Offset(float x, float y) => new TextItem(Text, new RectangleF(Bounds.X + x, Bounds.Y + y, Bounds.Width, Bounds.Height), Font, Alignment);
    }

    public class ImageItem : CanvasItem
    {
        public ImageItem(System.Drawing.Image image, RectangleF bounds) : base(bounds) { Image = image; }
        public System.Drawing.Image Image { get; }
        internal override CanvasItem Offset(float x, float y) => new ImageItem(Image, new RectangleF(Bounds.X + x, Bounds.Y + y, Bounds.Width, Bounds.Height));
    }

    /// <summary>Where a named control was placed on the page.</summary>
    public class ControlInfo : CanvasItem
    {
        public ControlInfo(string name, RectangleF bounds) : base(bounds) { Name = name; }
        public string Name { get; }
        internal override CanvasItem Offset(float x, float y) => new ControlInfo(Name, new RectangleF(Bounds.X + x, Bounds.Y + y, Bounds.Width, Bounds.Height));
    }

    public class Page
    {
        public Page() : this(8.27f, 11.69f) { }
        public Page(float width, float height) { Width = width; Height = height; }
        /// <summary>In inches.</summary>
        public float Width { get; set; }
        public float Height { get; set; }
        public SizeF Size => new SizeF(Width, Height);
        public PageOrientation Orientation => Width > Height ? PageOrientation.Landscape : PageOrientation.Portrait;
        public void Draw(Graphics graphics, RectangleF bounds, float scaleX, float scaleY, bool highQuality) => Render(graphics, bounds);
        public List<CanvasItem> CanvasItems { get; } = new List<CanvasItem>();
        public Drawing.Font Font { get; set; } = new Drawing.Font("Arial", 10);

        public void DrawImage(System.Drawing.Image image, RectangleF bounds) => CanvasItems.Add(new ImageItem(image, bounds));
        /// <summary>Draws an image behind what is already on the page when atBack is True.</summary>
        public void DrawImage(System.Drawing.Image image, bool atBack, RectangleF bounds)
        {
            if (atBack) CanvasItems.Insert(0, new ImageItem(image, bounds)); else DrawImage(image, bounds);
        }
        public void DrawImage(Drawing.Image image, RectangleF bounds) => DrawImage(image.Picture, bounds);
        public void DrawImage(Drawing.Image image, bool atBack, RectangleF bounds) => DrawImage(image.Picture, atBack, bounds);
        public void DrawImage(Drawing.Image image, float x, float y, float width, float height) => DrawImage(image.Picture, new RectangleF(x, y, width, height));
        public void DrawText(string text, RectangleF bounds) => CanvasItems.Add(new TextItem(text, bounds, Font, TextAlignment.Left));

        /// <summary>The size of the text in the page's font, in inches.</summary>
        public SizeF MeasureText(string text)
        {
            using (var bmp = new Bitmap(1, 1))
            using (var g = Graphics.FromImage(bmp))
            using (var font = Font.ToGdi())
            {
                g.PageUnit = GraphicsUnit.Inch;
                return g.MeasureString(text ?? "", font);
            }
        }

        /// <summary>Draws the page's items scaled into the target rectangle of the graphics' units.</summary>
        internal void Render(Graphics g, RectangleF target)
        {
            var state = g.Save();
            g.TranslateTransform(target.X, target.Y);
            g.ScaleTransform(target.Width / Width, target.Height / Height);
            // Only text and image items are drawn, and text is always black; ActiveReports pages
            // also carry lines, rectangles and colours, which this stub cannot hold.
            foreach (var item in CanvasItems)
            {
                if (item is TextItem t)
                    using (var font = t.Font.ToGdiInches())
                    using (var format = new StringFormat { Alignment = t.Alignment == TextAlignment.Right ? StringAlignment.Far : t.Alignment == TextAlignment.Center ? StringAlignment.Center : StringAlignment.Near })
                        g.DrawString(t.Text, font, Brushes.Black, t.Bounds, format);
                else if (item is ImageItem i) g.DrawImage(i.Image, i.Bounds);
            }
            g.Restore(state);
        }
    }

    public static class PageExtensions
    {
        public static void Draw(Page page, Graphics graphics, RectangleF bounds, float scaleX, float scaleY, bool highQuality) => page.Draw(graphics, bounds, scaleX, scaleY, highQuality);
    }

    public class PagesCollection : IEnumerable
    {
        private readonly List<Page> items = new List<Page>();
        public int Count => items.Count;
        public Page this[int index] => items[index];
        public void Add(Page page) => items.Add(page);
        public void Insert(int index, Page page) => items.Insert(index, page);
        public void RemoveAt(int index) => items.RemoveAt(index);
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();
        internal IEnumerable<Page> Pages => items;
    }
}

namespace GrapeCity.ActiveReports.Document
{
    using GrapeCity.ActiveReports.Document.Section;

    /// <summary>The pages of a section report's run.</summary>
    public class SectionDocument : IDisposable
    {
        public string Name { get; set; } = "";
        public PagesCollection Pages { get; } = new PagesCollection();
        public Printing.Printer Printer { get; set; } = new Printing.Printer();

        /// <summary>Prints every page on the document's printer.</summary>
        public bool Print(bool showPrintDialog, bool showPrintProgressDialog, bool usePrintingThread)
        {
            // showPrintProgressDialog and usePrintingThread are ignored here and printing runs on
            // the calling thread; in ActiveReports they show a progress dialog and print on a
            // separate thread.
            if (Pages.Count == 0) return false;
            var index = 0;
            Printer.DocumentName = Name;
            Printer.PrintPage += Handler;
            try
            {
                if (showPrintDialog)
                    using (var dlg = new System.Windows.Forms.PrintDialog { Document = Printer })
                        if (dlg.ShowDialog() != System.Windows.Forms.DialogResult.OK) return false;
                Printer.Print();
            }
            finally { Printer.PrintPage -= Handler; }
            return true;

            void Handler(object sender, PrintPageEventArgs e)
            {
                e.Graphics.PageUnit = GraphicsUnit.Inch;
                Pages[index].Render(e.Graphics, new RectangleF(0, 0, Pages[index].Width, Pages[index].Height));
                index++;
                e.HasMorePages = index < Pages.Count;
            }
        }

        public bool Print(bool showPrintDialog, bool showPrintProgressDialog) => Print(showPrintDialog, showPrintProgressDialog, false);

        public void Dispose() => Pages.Clear();
    }
}

namespace GrapeCity.ActiveReports.Document.Drawing
{
    [Flags] public enum FontStyle { Regular = 0, Bold = 1, Italic = 2, Underline = 4, Strikeout = 8 }
    public enum GraphicsUnit { World = 0, Display = 1, Pixel = 2, Point = 3, Inch = 4, Document = 5, Millimeter = 6 }

    public class Font
    {
        public Font(string name, float size) : this(name, size, FontStyle.Regular) { }
        public Font(string name, float size, FontStyle style) { Name = name; Size = size; Style = style; }
        /// <summary>
        /// The unit argument is dropped here, so the size is always read as points; the
        /// ActiveReports font keeps the unit it is given.
        /// </summary>
        public Font(string name, float size, FontStyle style, GraphicsUnit unit) : this(name, size, style) { }
        public string Name { get; }
        public string OriginalFontName => Name;
        /// <summary>In points.</summary>
        public float Size { get; }
        public FontStyle Style { get; }
        public bool Bold => Style.HasFlag(FontStyle.Bold);
        public bool Italic => Style.HasFlag(FontStyle.Italic);
        internal System.Drawing.Font ToGdi() => new System.Drawing.Font(Name, Size, (System.Drawing.FontStyle)(int)Style, System.Drawing.GraphicsUnit.Point);
        internal System.Drawing.Font ToGdiInches() => new System.Drawing.Font(Name, Size / 72f, (System.Drawing.FontStyle)(int)Style, System.Drawing.GraphicsUnit.World);
    }

    public class Image
    {
        private Image(System.Drawing.Image picture) { Picture = picture; }
        public System.Drawing.Image Picture { get; }
        public static Image FromStream(System.IO.Stream stream) => new Image(System.Drawing.Image.FromStream(stream));
    }
}

namespace GrapeCity.ActiveReports.Printing
{
    public enum PaperKind { Custom = 0, Letter = 1, Legal = 5, A3 = 8, A4 = 9, A5 = 11 }
    public enum Duplex { Default = -1, Simplex = 1, Vertical = 2, Horizontal = 3 }

    public class PaperSize : System.Drawing.Printing.PaperSize
    {
        public PaperSize(string name, int width, int height) : base(name, width, height) { }
    }

    /// <summary>The printer of a document: a print document whose page size the report can set.</summary>
    public class Printer : PrintDocument
    {
        // Without a valid printer (none installed) the page settings would throw: the paper is kept
        // here then, A4 by default.
        private System.Drawing.Printing.PaperSize paperSize = new System.Drawing.Printing.PaperSize("A4", 827, 1169);
        private bool landscape;
        public string PrinterName { get => PrinterSettings.PrinterName; set => PrinterSettings.PrinterName = value; }
        public System.Drawing.Printing.PaperSize PaperSize
        {
            get => PrinterSettings.IsValid ? DefaultPageSettings.PaperSize : paperSize;
            set { paperSize = value; if (PrinterSettings.IsValid) DefaultPageSettings.PaperSize = value; }
        }
        /// <summary>In inches.</summary>
        public float PaperWidth => PaperSize.Width / 100f;
        public float PaperHeight => PaperSize.Height / 100f;
        public bool Landscape
        {
            get => PrinterSettings.IsValid ? DefaultPageSettings.Landscape : landscape;
            set { landscape = value; if (PrinterSettings.IsValid) DefaultPageSettings.Landscape = value; }
        }
    }
}

namespace GrapeCity.ActiveReports.Data
{
    public class Field
    {
        public Field(string name) { Name = name; }
        public string Name { get; }
        public object Value { get; set; }
    }

    /// <summary>The report's fields: one per column of its data, holding the current row's values.</summary>
    public class FieldCollection : IEnumerable
    {
        private readonly List<Field> items = new List<Field>();
        public int Count => items.Count;
        public Field this[string name] => items.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        public Field this[int index] => items[index];
        public bool Contains(string name) => this[name] != null;
        public void Add(string name) { if (!Contains(name)) items.Add(new Field(name)); }
        public void Clear() => items.Clear();
        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();
        internal void Add(DataColumn column) => Add(column.ColumnName);
        internal object Value(string name) => this[name]?.Value;
        internal void SetRow(DataTable table, int index)
        {
            foreach (DataColumn c in table.Columns) this[c.ColumnName].Value = table.Rows[index][c];
        }
    }

    /// <summary>An SQL Server query whose rows the report runs over.</summary>
    public class SqlDBDataSource
    {
        public string ConnectionString { get; set; }
        public string SQL { get; set; }
        public int CommandTimeout { get; set; } = 30;

        internal DataTable Fetch()
        {
            using (var connection = new System.Data.SqlClient.SqlConnection(ConnectionString))
            using (var command = new System.Data.SqlClient.SqlCommand(SQL, connection) { CommandTimeout = CommandTimeout })
            {
                connection.Open();
                var table = new DataTable();
                using (var reader = command.ExecuteReader()) table.Load(reader);
                return table;
            }
        }
    }
}
