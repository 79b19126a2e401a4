// Stand-in for Word automation (no COM here): a plain .docx document, read as its paragraphs' text.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;
using System.Xml.Linq;
using garveLin.Net.Tools.WinWordInterop;

namespace Word
{
    /// <summary>
    /// Exports the paragraphs of a .docx as PDF, saves them as HTML or MHTML, or saves the .docx
    /// itself. Layout, pictures and fields are not rendered; XPS is not offered.
    /// </summary>
    [ProgId("Word.Document")]
    public class Document : _Document, IPersistFile
    {
        private static readonly XNamespace W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
        private readonly Application application;
        private string fileName;

        public Document() : this(new Application())
        {
        }

        internal Document(Application application)
        {
            this.application = application;
        }

        public _Application Application => application;
        object _Document.Shapes => throw new NotSupportedException("The Word stand-in has no shapes.");
        FormFields _Document.FormFields => throw new NotSupportedException("The Word stand-in has no form fields.");

        /// <summary>
        /// Load only records the path and ignores dwMode, so a missing or unreadable file fails at
        /// the first export or save, unlike Word, which opens the document here.
        /// </summary>
        public void Load(string pszFileName, int dwMode) => fileName = pszFileName;

        private List<string> Paragraphs()
        {
            using (var zip = ZipFile.OpenRead(fileName))
            using (var stream = zip.GetEntry("word/document.xml").Open())
                return XDocument.Load(stream).Descendants(W + "p")
                    .Select(p => string.Concat(p.Descendants().Where(e => e.Name == W + "t" || e.Name == W + "tab").Select(e => e.Name == W + "tab" ? "\t" : e.Value)))
                    .ToList();
        }

        /// <summary>
        /// All export options are ignored, so the whole document is always exported and never
        /// opened afterwards, whereas Word honours Range, From, To and OpenAfterExport.
        /// </summary>
        void _Document.ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat, bool OpenAfterExport, WdExportOptimizeFor OptimizeFor, WdExportRange Range, int From, int To, WdExportItem Item, bool IncludeDocProps, bool KeepIRM, WdExportCreateBookmarks CreateBookmarks, bool DocStructureTags, bool BitmapMissingFonts, bool UseISO19005_1, ref object FixedFormatExtClassPtr)
            => ExportAsFixedFormat(OutputFileName, (int)ExportFormat);

        /// <summary>
        /// Word's positional export arguments; only the file name and the format (PDF) count.
        /// </summary>
        public void ExportAsFixedFormat(string OutputFileName, int ExportFormat, params object[] options)
        {
            if (ExportFormat != (int)WdExportFormat.wdExportFormatPDF)
                throw new NotSupportedException("The Word stand-in exports PDF only.");
            using (var output = new FileStream(OutputFileName, FileMode.Create))
            {
                var pdf = new iTextSharp.text.Document(iTextSharp.text.PageSize.A4, 72, 72, 72, 72);
                iTextSharp.text.pdf.PdfWriter.GetInstance(pdf, output);
                pdf.Open();
                foreach (var paragraph in Paragraphs())
                    pdf.Add(new iTextSharp.text.Paragraph(paragraph.Length == 0 ? " " : paragraph));
                pdf.Close();
            }
        }

        /// <summary>
        /// Word's positional SaveAs arguments; only the file name and the format count.
        /// </summary>
        public void SaveAs(object FileName, object FileFormat, params object[] options)
        {
            var target = (string)FileName;
            switch ((WdSaveFormat)Convert.ToInt32(FileFormat))
            {
                case WdSaveFormat.wdFormatFilteredHTML:
                case WdSaveFormat.wdFormatHTML:
                    File.WriteAllText(target, Html(), Encoding.UTF8);
                    break;
                case WdSaveFormat.wdFormatWebArchive:
                    File.WriteAllText(target, Mhtml(), Encoding.ASCII);
                    break;
                case WdSaveFormat.wdFormatDocument:
                case WdSaveFormat.wdFormatDocumentDefault:
                case WdSaveFormat.wdFormatXMLDocument:
                    File.Copy(fileName, target, true);
                    break;
                default:
                    throw new NotSupportedException("The Word stand-in cannot save as " + FileFormat);
            }
        }

        private string Html()
            => "<html><head><meta charset=\"utf-8\"><title>" + WebUtility.HtmlEncode(Path.GetFileNameWithoutExtension(fileName)) + "</title></head><body>"
               + string.Concat(Paragraphs().Select(p => "<p>" + WebUtility.HtmlEncode(p) + "</p>")) + "</body></html>";

        private string Mhtml()
        {
            var boundary = "----=_NextPart_" + Guid.NewGuid().ToString("N");
            return "MIME-Version: 1.0\r\nContent-Type: multipart/related; boundary=\"" + boundary + "\"; type=\"text/html\"\r\n\r\n"
                   + "--" + boundary + "\r\nContent-Type: text/html; charset=\"utf-8\"\r\nContent-Transfer-Encoding: base64\r\n\r\n"
                   + Convert.ToBase64String(Encoding.UTF8.GetBytes(Html()), Base64FormattingOptions.InsertLineBreaks) + "\r\n\r\n--" + boundary + "--\r\n";
        }

        /// <summary>
        /// The close options are ignored and nothing is saved or released, unlike Word, which
        /// closes the document and applies the save choice it is given.
        /// </summary>
        public void Close(params object[] options)
        {
        }

        public void GetClassID(out Guid pClassID) => pClassID = GetType().GUID;
        /// <summary>
        /// This always returns 1 (S_FALSE, unchanged), whereas Word reports whether the document
        /// has actually changed.
        /// </summary>
        public int IsDirty() => 1;
        public void Save(string pszFileName, bool fRemember) => SaveAs(pszFileName, (int)WdSaveFormat.wdFormatDocumentDefault);
        public void SaveCompleted(string pszFileName) { }
        public void GetCurFile(out string ppszFileName) => ppszFileName = fileName;
    }
}
