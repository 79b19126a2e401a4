// Stand-in for GrapeCity ActiveReports (not served): exports of a report's pages - PDF through
// iTextSharp, TIFF through System.Drawing, HTML and RTF as text, Excel through OpenXml.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using GrapeCity.ActiveReports.Document;
using X = DocumentFormat.OpenXml.Spreadsheet;
using SectionPage = GrapeCity.ActiveReports.Document.Section.Page;
using GrapeCity.ActiveReports.Document.Section;
using iTextSharp.text.pdf;
using ExportPages = GrapeCity.ActiveReports.Export.Pages;
using Workbook = GrapeCity.ActiveReports.Export.Workbook;

namespace GrapeCity.ActiveReports.Export
{
    /// <summary>Page selection and text lines shared by the exports.</summary>
    internal static class Pages
    {
        /// <summary>The pages of a range such as "1-2" or "1,3"; all pages when it is empty.</summary>
        internal static List<SectionPage> Select(SectionDocument doc, string range)
        {
            var all = doc.Pages.Cast<SectionPage>().ToList();
            if (string.IsNullOrWhiteSpace(range)) return all;
            var picked = new List<SectionPage>();
            foreach (var part in range.Split(','))
            {
                var ends = part.Split('-').Select(s => int.Parse(s.Trim())).ToArray();
                for (var n = ends[0]; n <= ends[ends.Length - 1] && n <= all.Count; n++) picked.Add(all[n - 1]);
            }
            return picked;
        }

        /// <summary>The page's texts as lines, top to bottom and left to right.</summary>
        internal static List<List<TextItem>> Lines(SectionPage page) => page.CanvasItems.OfType<TextItem>()
            .GroupBy(t => Math.Round(t.Bounds.Y, 2)).OrderBy(g => g.Key).Select(g => g.OrderBy(t => t.Bounds.X).ToList()).ToList();

        internal static Bitmap Bitmap(SectionPage page, int dpi)
        {
            var bmp = new Bitmap((int)(page.Width * dpi), (int)(page.Height * dpi));
            bmp.SetResolution(dpi, dpi);
            using (var g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                g.PageUnit = GraphicsUnit.Inch;
                page.Render(g, new RectangleF(0, 0, page.Width, page.Height));
            }
            return bmp;
        }

        internal static void Write(string fileName, Action<Stream> export)
        {
            using (var s = File.Create(fileName)) export(s);
        }
    }

    /// <summary>A one-sheet XLSX of text rows.</summary>
    internal static class Workbook
    {
        internal static void Write(Stream stream, IEnumerable<IEnumerable<string>> rows)
        {
            using (var ms = new MemoryStream())
            {
                using (var doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Create(ms, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
                {
                    var wb = doc.AddWorkbookPart();
                    wb.Workbook = new X.Workbook();
                    var ws = wb.AddNewPart<DocumentFormat.OpenXml.Packaging.WorksheetPart>();
                    var data = new X.SheetData();
                    foreach (var row in rows)
                        data.Append(new X.Row(row.Select(t => new X.Cell { DataType = X.CellValues.InlineString, InlineString = new X.InlineString(new X.Text(t)) })));
                    ws.Worksheet = new X.Worksheet(data);
                    wb.Workbook.AppendChild(new X.Sheets(new X.Sheet { Id = wb.GetIdOfPart(ws), SheetId = 1, Name = "Sheet1" }));
                }
                ms.WriteTo(stream);
            }
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Pdf.Section
{
    public enum PdfVersion { Pdf11 = 0, Pdf12 = 1, Pdf13 = 2, Pdf14 = 3, Pdf15 = 4, Pdf16 = 5, Pdf17 = 6, PdfA1a = 11, PdfA1b = 12, PdfA2a = 13, PdfA2b = 14, PdfA2u = 15, PdfA3a = 16, PdfA3b = 17, PdfA3u = 18 }

    public class PdfDocumentOptions
    {
        public string Application { get; set; }
        public string Author { get; set; }
        public string Keywords { get; set; }
        public string Subject { get; set; }
        public string Title { get; set; }
    }

    /// <summary>Writes each page's texts and pictures at their places.</summary>
    public class PdfExport : System.ComponentModel.Component
    {
        public PdfDocumentOptions Options { get; } = new PdfDocumentOptions();
        /// <summary>
        /// ImageResolution, ImageQuality, ImageInterpolation and Version are stored but not used by
        /// this stub; the ActiveReports export applies them to the images and to the PDF version or
        /// PDF/A level it writes.
        /// </summary>
        public int ImageResolution { get; set; } = 150;
        public Enums.ImageQuality ImageQuality { get; set; }
        public Enums.ImageInterpolation ImageInterpolation { get; set; }
        public PdfVersion Version { get; set; } = PdfVersion.Pdf14;

        public void Export(SectionDocument document, Stream stream) => Export(document, stream, "");
        public void Export(SectionDocument document, string fileName) => ExportPages.Write(fileName, s => Export(document, s));
        public void Export(SectionDocument document, string fileName, string pageRange) => ExportPages.Write(fileName, s => Export(document, s, pageRange));

        public void Export(SectionDocument document, Stream stream, string pageRange)
        {
            var pages = ExportPages.Select(document, pageRange);
            var first = pages.FirstOrDefault();
            var pdf = new iTextSharp.text.Document(new iTextSharp.text.Rectangle((first?.Width ?? 8.27f) * 72, (first?.Height ?? 11.69f) * 72));
            var writer = PdfWriter.GetInstance(pdf, new NonClosingStream(stream));
            if (Options.Application != null) pdf.AddCreator(Options.Application);
            if (Options.Author != null) pdf.AddAuthor(Options.Author);
            if (Options.Keywords != null) pdf.AddKeywords(Options.Keywords);
            if (Options.Subject != null) pdf.AddSubject(Options.Subject);
            pdf.AddTitle(Options.Title ?? document.Name ?? "");
            pdf.Open();
            foreach (var page in pages)
            {
                pdf.SetPageSize(new iTextSharp.text.Rectangle(page.Width * 72, page.Height * 72));
                pdf.NewPage();
                var cb = writer.DirectContent;
                var height = page.Height * 72;
                foreach (var item in page.CanvasItems)
                {
                    var r = item.Bounds;
                    if (item is ImageItem img)
                    {
                        using (var ms = new MemoryStream())
                        {
                            img.Image.Save(ms, ImageFormat.Png);
                            var pic = iTextSharp.text.Image.GetInstance(ms.ToArray());
                            pic.ScaleAbsolute(r.Width * 72, r.Height * 72);
                            pic.SetAbsolutePosition(r.X * 72, height - (r.Y + r.Height) * 72);
                            cb.AddImage(pic);
                        }
                    }
                    else if (item is TextItem t && t.Text.Length > 0)
                    {
                        var style = (t.Font.Bold ? iTextSharp.text.Font.BOLD : 0) | (t.Font.Italic ? iTextSharp.text.Font.ITALIC : 0);
                        // Every text is set in Helvetica at the font's size, bold and italic,
                        // whatever its font name; the ActiveReports export draws with the report's
                        // own fonts.
                        var font = new iTextSharp.text.Font(iTextSharp.text.Font.HELVETICA, t.Font.Size, style);
                        var ct = new ColumnText(cb);
                        var align = t.Alignment == TextAlignment.Right ? iTextSharp.text.Element.ALIGN_RIGHT : t.Alignment == TextAlignment.Center ? iTextSharp.text.Element.ALIGN_CENTER : iTextSharp.text.Element.ALIGN_LEFT;
                        ct.SetSimpleColumn(new iTextSharp.text.Phrase(t.Text, font), r.X * 72, height - (r.Y + Math.Max(r.Height, t.Font.Size * 1.3f / 72)) * 72 - t.Font.Size, (r.X + Math.Max(r.Width, 0.1f)) * 72, height - r.Y * 72, t.Font.Size * 1.2f, align);
                        ct.Go();
                    }
                }
            }
            if (pages.Count == 0) { pdf.NewPage(); writer.PageEmpty = false; }
            pdf.Close();
        }

        /// <summary>iTextSharp closes its stream with the document; the caller's stream stays open.</summary>
        private sealed class NonClosingStream : Stream
        {
            private readonly Stream inner;
            public NonClosingStream(Stream inner) { this.inner = inner; }
            public override bool CanRead => false;
            public override bool CanSeek => false;
            public override bool CanWrite => true;
            public override long Length => inner.Length;
            public override long Position { get => inner.Position; set => inner.Position = value; }
            public override void Flush() => inner.Flush();
            public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => inner.Write(buffer, offset, count);
            protected override void Dispose(bool disposing) => inner.Flush();
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Pdf.Enums
{
    public enum ImageInterpolation { None = 0, Auto = 1, Dithered = 2 }
    public enum ImageQuality { Lowest = 0, Medium = 1, Highest = 2 }
}

namespace GrapeCity.ActiveReports.Export.Image.Tiff.Section
{
    public enum CompressionScheme { None = 0, Ccitt3 = 1, Rle = 2, Lzw = 3, Ccitt4 = 4 }

    /// <summary>Writes the pages as the frames of one TIFF file.</summary>
    public class TiffExport
    {
        public CompressionScheme CompressionScheme { get; set; } = CompressionScheme.Lzw;
        public int Dpi { get; set; } = 200;

        public void Export(SectionDocument document, Stream stream) => Export(document, stream, "");
        public void Export(SectionDocument document, string fileName) => ExportPages.Write(fileName, s => Export(document, s, ""));

        public void Export(SectionDocument document, Stream stream, string pageRange)
        {
            var codec = ImageCodecInfo.GetImageEncoders().First(c => c.FormatID == ImageFormat.Tiff.Guid);
            var compression = CompressionScheme == CompressionScheme.None ? EncoderValue.CompressionNone : CompressionScheme == CompressionScheme.Ccitt3 ? EncoderValue.CompressionCCITT3
                : CompressionScheme == CompressionScheme.Ccitt4 ? EncoderValue.CompressionCCITT4 : CompressionScheme == CompressionScheme.Rle ? EncoderValue.CompressionRle : EncoderValue.CompressionLZW;
            var pages = ExportPages.Select(document, pageRange).Select(p => ExportPages.Bitmap(p, Dpi)).ToList();
            try
            {
                if (pages.Count == 0) return;
                var first = new EncoderParameters(2);
                first.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (long)EncoderValue.MultiFrame);
                first.Param[1] = new EncoderParameter(System.Drawing.Imaging.Encoder.Compression, (long)compression);
                pages[0].Save(stream, codec, first);
                var next = new EncoderParameters(2);
                next.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (long)EncoderValue.FrameDimensionPage);
                next.Param[1] = new EncoderParameter(System.Drawing.Imaging.Encoder.Compression, (long)compression);
                foreach (var p in pages.Skip(1)) pages[0].SaveAdd(p, next);
                var flush = new EncoderParameters(1);
                flush.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, (long)EncoderValue.Flush);
                if (pages.Count > 1) pages[0].SaveAdd(flush);
            }
            finally { pages.ForEach(p => p.Dispose()); }
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Html.Section
{
    public enum HtmlOutputType { RawHtml = 0, DIV = 1, DynamicHtml = 2 }
    public enum HtmlCharacterSet { UTF8 = 0, Unicode = 1 }

    /// <summary>Writes the pages as HTML, each text and picture at its place. Written to a file, the
    /// pictures go to files beside it named after it; written to a stream, they are embedded.</summary>
    public class HtmlExport
    {
        /// <summary>
        /// OutputType is not used: every output is absolutely placed divs, while ActiveReports
        /// writes different markup for each output type.
        /// </summary>
        public HtmlOutputType OutputType { get; set; }
        public HtmlCharacterSet CharacterSet { get; set; }

        public void Export(SectionDocument document, string fileName)
        {
            var count = 0;
            var name = Path.GetFileNameWithoutExtension(fileName);
            ExportPages.Write(fileName, s => Write(document, s, image =>
            {
                var file = name + (++count) + ".png";
                image.Save(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(fileName)), file), ImageFormat.Png);
                return file;
            }));
        }

        public void Export(SectionDocument document, Stream stream) => Write(document, stream, image =>
        {
            using (var ms = new MemoryStream())
            {
                image.Save(ms, ImageFormat.Png);
                return "data:image/png;base64," + Convert.ToBase64String(ms.ToArray());
            }
        });

        private void Write(SectionDocument document, Stream stream, Func<System.Drawing.Image, string> source)
        {
            string Box(RectangleF r) => FormattableString.Invariant($"position:absolute;left:{r.X:0.###}in;top:{r.Y:0.###}in;width:{r.Width:0.###}in");
            var html = new StringBuilder($"<!DOCTYPE html><html><head><meta charset=\"{(CharacterSet == HtmlCharacterSet.Unicode ? "utf-16" : "utf-8")}\"><title>{WebUtility.HtmlEncode(document.Name)}</title></head><body>");
            foreach (SectionPage page in document.Pages)
            {
                html.Append(FormattableString.Invariant($"<div style=\"position:relative;width:{page.Width}in;height:{page.Height}in;page-break-after:always\">"));
                foreach (var item in page.CanvasItems)
                {
                    // Only bold is carried over from the font; italic and underline are dropped,
                    // which the ActiveReports export keeps.
                    if (item is TextItem t)
                        html.Append(FormattableString.Invariant($"<div style=\"{Box(t.Bounds)};font-family:{t.Font.Name};font-size:{t.Font.Size}pt;text-align:{t.Alignment.ToString().ToLowerInvariant()}{(t.Font.Bold ? ";font-weight:bold" : "")}\">{WebUtility.HtmlEncode(t.Text).Replace("\n", "<br>")}</div>"));
                    else if (item is ImageItem i)
                        html.Append(FormattableString.Invariant($"<img src=\"{source(i.Image)}\" style=\"{Box(i.Bounds)};height:{i.Bounds.Height:0.###}in\">"));
                }
                html.Append("</div>");
            }
            var bytes = (CharacterSet == HtmlCharacterSet.Unicode ? Encoding.Unicode : Encoding.UTF8).GetBytes(html.Append("</body></html>").ToString());
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Word.Section
{
    /// <summary>Writes the pages' texts as RTF, line by line, with a page break between pages.</summary>
    public class RtfExport
    {
        public void Export(SectionDocument document, string fileName) => ExportPages.Write(fileName, s => Export(document, s));

        public void Export(SectionDocument document, Stream stream)
        {
            // Pictures and positions are dropped: only texts remain, joined by tabs within a line
            // and by line breaks between lines; the ActiveReports RTF export keeps the page layout
            // and images.
            var pages = document.Pages.Cast<SectionPage>().Select(p => string.Join("\n", ExportPages.Lines(p).Select(l => string.Join("\t", l.Select(t => t.Text)))));
            var bytes = Encoding.ASCII.GetBytes(Rtf.FromText(string.Join("\f", pages)).Replace("\f", @"\page "));
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}

namespace GrapeCity.ActiveReports.Export.Excel.Section
{
    public enum FileFormat { Xls95 = 0, Xls97Plus = 1, Xlsx = 2 }

    /// <summary>Writes each line of the pages as a row of a worksheet, each text in its own cell.</summary>
    public class XlsExport
    {
        /// <summary>
        /// FileFormat, AutoRowHeight, MultiSheet and RemoveVerticalSpace are not used: the output
        /// is always a one-sheet XLSX, even for Xls95 or Xls97Plus, which ActiveReports writes as
        /// binary XLS files.
        /// </summary>
        public FileFormat FileFormat { get; set; } = FileFormat.Xlsx;
        public bool AutoRowHeight { get; set; }
        public bool MultiSheet { get; set; }
        public bool RemoveVerticalSpace { get; set; }

        public void Export(SectionDocument document, string fileName) => ExportPages.Write(fileName, s => Export(document, s));

        public void Export(SectionDocument document, Stream stream)
        {
            var rows = document.Pages.Cast<SectionPage>().SelectMany(ExportPages.Lines).Select(l => l.Select(t => t.Text));
            Workbook.Write(stream, rows);
        }
    }
}
