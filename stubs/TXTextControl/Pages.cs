// Stand-in for TX Text Control (not served): page layout of the text model, used alike for the
// page count, page images, printing and the PDF written through iTextSharp.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using iTextSharp.text.pdf;

namespace TXTextControl
{
    /// <summary>A whole document: body, headers and footers, frames and page settings.</summary>
    internal class TextDocument
    {
        internal TextDocument() : this(new TextPart()) { }
        internal TextDocument(TextPart body) { Body = body; HeadersAndFooters = new HeaderFooterCollection(); }

        internal TextPart Body { get; }
        internal HeaderFooterCollection HeadersAndFooters { get; }
        /// <summary>A4 in hundredths of an inch, with 2.5 cm margins.</summary>
        internal PageSize PageSize { get; set; } = DefaultSize();
        internal PageMargins PageMargins { get; set; } = DefaultMargins();
        internal static PageSize DefaultSize() => new PageSize(827, 1169);
        internal static PageMargins DefaultMargins() => new PageMargins(98, 98, 98, 98);

        internal void Clear()
        {
            Body.Clear();
            HeadersAndFooters.Items.Clear();
        }

        internal bool Landscape
        {
            get => PageSize.Width > PageSize.Height;
            set { if (value != Landscape) PageSize = new PageSize(PageSize.Height, PageSize.Width); }
        }

        internal void Load(byte[] data, Enum type, LoadSettings settings) => Formats.Read(this, data, Formats.Kind(type), settings);

        internal void Load(string fileName, StreamType type, LoadSettings settings)
        {
            Load(File.ReadAllBytes(fileName), type, settings);
            if (settings != null) settings.LoadedFile = fileName;
        }

        internal byte[] Save(Enum type) => Formats.Write(Body, Formats.Kind(type), this);

        internal void Save(string fileName, StreamType type, SaveSettings settings)
        {
            File.WriteAllBytes(fileName, Save(type));
            if (settings != null) settings.SavedFile = fileName;
        }

        /// <summary>Prints every page through the print document.</summary>
        internal void Print(System.Drawing.Printing.PrintDocument document)
        {
            var page = 0;
            document.BeginPrint += (s, e) => page = 0;
            document.PrintPage += (s, e) => { Draw(e.Graphics, ++page); e.HasMorePages = page < Layout().Count; };
            document.Print();
        }

        internal const float FontSize = 10f, LineHeight = 12f;
        private static readonly BaseFont Font = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, false);

        private float PointsWidth => PageSize.Width * 0.72f;
        private float PointsHeight => PageSize.Height * 0.72f;

        /// <summary>The body's lines, wrapped at the text width and cut into pages.</summary>
        internal List<List<string>> Layout()
        {
            // Pages are cut from the body's plain text alone, measured in Helvetica at one font
            // size and line height, so formatting, headers, footers, images, frames and tables
            // take no room, unlike TX Text Control, whose layout follows all of them.
            var width = PointsWidth - (PageMargins.Left + PageMargins.Right) * 0.72f;
            var perPage = Math.Max(1, (int)((PointsHeight - (PageMargins.Top + PageMargins.Bottom) * 0.72f) / LineHeight));
            var lines = new List<string>();
            foreach (var para in Body.Text.Replace("\r", "").Split('\n'))
            {
                var line = "";
                foreach (var word in para.Split(' '))
                {
                    var next = line.Length == 0 ? word : line + " " + word;
                    if (line.Length > 0 && Font.GetWidthPoint(next, FontSize) > width) { lines.Add(line); line = word; }
                    else line = next;
                }
                lines.Add(line);
            }
            var pages = new List<List<string>>();
            for (var i = 0; i < lines.Count; i += perPage) pages.Add(lines.Skip(i).Take(perPage).ToList());
            if (pages.Count == 0) pages.Add(new List<string>());
            return pages;
        }

        private string HeaderText(int page, bool header)
        {
            var type = header ? (page == 1 ? HeaderFooterType.FirstPageHeader : HeaderFooterType.Header) : (page == 1 ? HeaderFooterType.FirstPageFooter : HeaderFooterType.Footer);
            return (HeadersAndFooters.GetItem(type) ?? (page == 1 ? HeadersAndFooters.GetItem(header ? HeaderFooterType.Header : HeaderFooterType.Footer) : null))?.Text ?? "";
        }

        /// <summary>Draws one page (1-based) in points onto the graphics.</summary>
        internal void Draw(Graphics g, int page)
        {
            var pages = Layout();
            if (page < 1 || page > pages.Count) return;
            var unit = g.PageUnit;
            g.PageUnit = GraphicsUnit.Point;
            using (var font = new System.Drawing.Font("Arial", FontSize))
            {
                var x = PageMargins.Left * 0.72f;
                var y = PageMargins.Top * 0.72f;
                foreach (var l in HeaderText(page, true).Split('\n')) g.DrawString(l, font, Brushes.Black, x, y - LineHeight * 2);
                foreach (var l in pages[page - 1]) { g.DrawString(l, font, Brushes.Black, x, y); y += LineHeight; }
                g.DrawString(HeaderText(page, false), font, Brushes.Black, x, PointsHeight - PageMargins.Bottom * 0.72f + LineHeight);
            }
            g.PageUnit = unit;
        }

        /// <summary>The page as SVG at the given resolution.</summary>
        internal string Svg(int page, int dpi)
        {
            var k = dpi / 72f;
            var svg = new System.Text.StringBuilder($"<svg xmlns=\"http://www.w3.org/2000/svg\" width=\"{(int)(PointsWidth * k)}\" height=\"{(int)(PointsHeight * k)}\">");
            var y = PageMargins.Top * 0.72f + FontSize;
            foreach (var l in Layout()[page - 1])
            {
                svg.Append($"<text x=\"{(int)(PageMargins.Left * 0.72f * k)}\" y=\"{(int)(y * k)}\" font-family=\"Arial\" font-size=\"{FontSize * k}\">{System.Net.WebUtility.HtmlEncode(l)}</text>");
                y += LineHeight;
            }
            return svg.Append("</svg>").ToString();
        }

        /// <summary>Writes every page as PDF text.</summary>
        internal byte[] Pdf()
        {
            using (var ms = new MemoryStream())
            {
                var pdf = new iTextSharp.text.Document(new iTextSharp.text.Rectangle(PointsWidth, PointsHeight));
                var writer = PdfWriter.GetInstance(pdf, ms);
                pdf.Open();
                var pages = Layout();
                for (var i = 0; i < pages.Count; i++)
                {
                    if (i > 0) pdf.NewPage();
                    var cb = writer.DirectContent;
                    cb.BeginText();
                    cb.SetFontAndSize(Font, FontSize);
                    var x = PageMargins.Left * 0.72f;
                    var y = PointsHeight - PageMargins.Top * 0.72f - FontSize;
                    cb.ShowTextAligned(0, HeaderText(i + 1, true).Replace("\n", " "), x, y + LineHeight * 2, 0);
                    foreach (var l in pages[i]) { cb.ShowTextAligned(0, l, x, y, 0); y -= LineHeight; }
                    cb.ShowTextAligned(0, HeaderText(i + 1, false).Replace("\n", " "), x, PageMargins.Bottom * 0.72f - LineHeight, 0);
                    cb.EndText();
                }
                pdf.Close();
                return ms.ToArray();
            }
        }
    }

    /// <summary>One laid-out page.</summary>
    public class Page
    {
        private readonly TextDocument doc;
        internal Page(TextDocument doc, int number) { this.doc = doc; Number = number; }

        public enum PageContent { All = 0, TextOnly = 1 }

        public int Number { get; }
        /// <summary>The stand-in keeps one section.</summary>
        public int Section => 1;
        /// <summary>The page's bounds in twips.</summary>
        public Rectangle Bounds => new Rectangle(0, 0, (int)(doc.PageSize.Width * 14.4), (int)(doc.PageSize.Height * 14.4));

        /// <summary>The page as SVG at the given resolution.</summary>
        public string GetImage(PageContent content, int dpi) => doc.Svg(Number, dpi);
    }

    /// <summary>The document's pages; Item and the indexer count from 1.</summary>
    public class PageCollection : IEnumerable
    {
        private readonly List<Page> pages;
        internal PageCollection(TextDocument doc) { pages = Enumerable.Range(1, doc.Layout().Count).Select(n => new Page(doc, n)).ToList(); }
        public int Count => pages.Count;
        public Page this[int number] => pages[number - 1];
        public IEnumerator GetEnumerator() => pages.GetEnumerator();
    }
}
