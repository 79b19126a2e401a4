/*
 * Wraps iTextSharp so a PDF can be loaded lazily from bytes, from a file path or through a
 * caller-supplied stream opener, edited through a stamper, and rebuilt with PdfCopy as PDF/A-1a
 * with sRGB output intents. Rebuilding covers reordering, appending, combining and extracting
 * pages. Instance state is shared. GetReader caches one PdfReader, and GetPdf builds a stamper
 * that writes into resultStream. Each rebuild stores its output in pdfBytes and clears or replaces
 * the reader, so the next read sees the new document. Static helpers convert units and bitmaps to
 * PDF images, look up TrueType font files in the registry and test whether a page is nearly empty.
 * A nested content-stream parser turns a page's text operators into positioned fragments, which
 * classificators match by regex, by rectangle, or by position relative to a key text, yielding
 * named values per page.
 */
using System;
using System.IO;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using iTextSharp.text.pdf;
using System.Collections.Generic;
using System.Diagnostics;
using iTextSharp.text;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Xml;
using System.Linq;
using System.Drawing.Drawing2D;
using mimevel.common.Exceptions;
using Microsoft.Win32;
using System.Text.RegularExpressions;
using Org.BouncyCastle.Security;
using SkiaSharp.Views.Desktop;

namespace garveLin.Net.Tools {
    /// <summary>
    /// A Utility class for working with PDF files.
    /// </summary>
    public partial class Pdf : IPdfDocument, IDisposable
    {
        /// <summary>
        /// Source path of the document and default target of Save(Action). GetReader reads it only
        /// when pdfBytes is null.
        /// </summary>
        private string pdfFileName;
        /// <summary>
        /// In-memory document bytes. GetReader prefers them over the file name, and every rebuild
        /// overwrites them with its output.
        /// </summary>
        private byte[] pdfBytes;
        /// <summary>
        /// Reader cached by GetReader. Rebuilds close it and set it to null, or reopen it, so later
        /// reads see the new bytes.
        /// </summary>
        private PdfReader reader;
        /// <summary>
        /// Stamper created on first page access. While it exists, its output goes to resultStream
        /// and becomes final only after FinalizePdf.
        /// </summary>
        private PdfStamper stamper;
        /// <summary>
        /// Holds the edited output. A non-null value marks that the document has been changed, and
        /// Save and GetResultPdfBytes use it to choose between edited and original content.
        /// </summary>
        private MemoryStream resultStream;
        /// <summary>
        /// Optional opener that maps pdfFileName to a readable stream. It is used instead of direct
        /// file access when no bytes are held.
        /// </summary>
        private readonly Func<string, Stream> fnOpenFileStrm;
        /// <summary>
        /// sRGB ICC profile read from an embedded resource on first need and kept for every later
        /// SetOutputIntents call.
        /// </summary>
        private static byte[] srgb;
        /// <summary>
        /// Lowercased registry font names, plus derived family keys, mapped to full font file
        /// paths. The map is built once per process.
        /// </summary>
        private static Dictionary<string, string> pdfFontNameToTrueTypeFontPath;


        /// <summary>
        /// Create a new PDF Helper.
        /// </summary>
        /// <param name="resultPartFileName">The result PDF. This files could be different from this file. If not
        /// null this file will be overwritten by method Save</param>
        [Obsolete]
        public Pdf(string resultPartFileName)
        {
            // With neither bytes nor an opener, GetReader reads this path straight from disk.
            this.pdfFileName = resultPartFileName;
        }

        public Pdf(string resultPartFileName, Func<string, Stream> fnOpenFileStream)
        {
            this.pdfFileName = resultPartFileName;
            // The opener is called with the stored file name each time a reader must be created or
            // the unedited source must be copied in Save.
            this.fnOpenFileStrm = fnOpenFileStream;
        }

        public Pdf(byte[] inputPdfBytes)
        {
            // The given array becomes the source that GetReader reads. If nothing is edited,
            // GetResultPdfBytes returns this same array.
            this.pdfBytes = inputPdfBytes;
        }

        /// <summary>
        /// Reports true only when the XMP metadata contains a pdfaExtension:schemas node below
        /// rdf:RDF/rdf:Description. No other PDF/A rule is checked.
        /// </summary>
        public bool GetIsValidPdfA()
        {

            using (var reader = GetReader())
            {
                // The metadata bytes are parsed as XML, and the XPath query runs through a
                // navigator that shares the namespace manager's name table.
                XDocument document = XDocument.Load(new MemoryStream(reader.Metadata));

                var nsmgr = new XmlNamespaceManager(new NameTable());

                var navigator = document.Document.CreateNavigator(nsmgr.NameTable);
                nsmgr.AddNamespace("rdf", "http://www.w3.org/1999/02/22-rdf-syntax-ns#");
                nsmgr.AddNamespace("pdfaExtension", "http://www.aiim.org/pdfa/ns/extension/");
                nsmgr.AddNamespace("xmlns:pdfaSchema", "http://www.aiim.org/pdfa/ns/schema#");
                nsmgr.AddNamespace("xmlns:pdfaProperty", "http://www.aiim.org/pdfa/ns/property#");
                var pdfAschemasNode = navigator.SelectSingleNode("//rdf:RDF/rdf:Description/pdfaExtension:schemas", nsmgr);
                return pdfAschemasNode != null;
            }
        }



        /// <summary>
        /// Return the reader.
        /// </summary>
        private PdfReader GetReader()
        {
            // Lazily opens the one reader for this instance. The source is chosen in this order:
            // pdfBytes, then the stream opener, then the file path. Later calls return the cached
            // reader until a rebuild clears it.
            if (reader == null)
            {
                if (pdfBytes != null)
                {
                    reader = new PdfReader(new RandomAccessFileOrArray(pdfBytes), null);
                }
                else if (fnOpenFileStrm != null)
                {
                    // The opened stream is copied fully into memory and disposed at once, so the
                    // reader does not depend on the caller's stream staying open.
                    using (var s = fnOpenFileStrm(pdfFileName))
                    {
                        MemoryStream ms = new MemoryStream();
                        s.CopyTo(ms);
                        reader = new PdfReader(ms.ToArray());
                    }
                }
                else
                {
                    reader = new PdfReader(new RandomAccessFileOrArray(pdfFileName), null);
                }
            }
            return reader;
        }

        /// <summary>
        /// Return the Stamper for further editing.
        /// </summary>
        private PdfStamper GetPdf()
        {
            // The first call wraps the reader in a stamper that writes into a new resultStream.
            // From then on resultStream is non-null, which blocks ReorganizePages and makes Save
            // write edited output.
            if (stamper == null)
            {
                resultStream = new MemoryStream();
                // The null version character keeps the source PDF version, and the final true
                // opens the stamper in append mode, so edits are added as an incremental update.
                stamper = new PdfStamper(GetReader(), resultStream, '\0', true);
            }
            
            return stamper;
        }

        /// <summary>
        /// Get the number of pages in the file.
        /// </summary>
        public int PageCount
        {
            // Creates the reader if needed but not the stamper, so it may be called before
            // ReorganizePages.
            get { return GetReader().NumberOfPages; }
        }

        /// <summary>
        /// Return a Page object for you to work with. Pages start at 1.
        /// </summary>
        /// <param name="pageNo">The 1-based index of the page</param>
        /// <returns>A Page object</returns>
        public WritablePdfPage Page(int pageNo)
        {
            // Each call creates the stamper on first use. The returned page draws into the
            // stamper's over-content layer.
            return new WritablePdfPage(GetPdf(), pageNo);
        }

        public WritablePdfPage GetUnderContentWritablePage(int pageNo)
        {
            // Same as Page, but passes overContent false, so drawing goes to the layer beneath the
            // existing page content.
            return new WritablePdfPage(GetPdf(), pageNo, overContent: false);
        }

        public ReadonlyImportablePdfPage GetImportablePdfPage(int pageNo)
        {
            // Only values below 1 are rejected here. The page object is built on the currently
            // cached reader field.
            if (pageNo < 1)
            {
                throw new InvalidParameterException($"Invalid Page Number {pageNo}. Page numbers are 1-based.");
            }

            return new ReadonlyImportablePdfPage(this.reader, pageNo);
        }

        /// <summary>
        /// Convert millimeters to PDF unit (postscript) points.
        /// </summary>
        /// <param name="mm">Millimeters.</param>
        /// <returns>Result in PDF unit points.</returns>
        public static float MMtoPdf(float mm)
        {
            // 25.4 mm is one inch, which is 72 points. For example, 25 mm gives 25 / 25.4 * 72 =
            // 70.87 points.
            return (float)(mm / 25.4 * 72.0);
        }

        /// <summary>
        /// Im Gegenzug Pdf Einheiten in Millimeter
        /// </summary>
        /// <param name="pdfUnits"></param>
        /// <returns></returns>
        public static float PdfToMM(float pdfUnits)
        {
            // Inverse of MMtoPdf. For example, 72 points give 72 / 72 * 25.4 = 25.4 mm.
            return (float)(pdfUnits / 72f * 25.4f);
        }

        public void ReorganizePages(int[] originalPageNumbers)
        {
            // Rebuilding needs an untouched reader. Once the stamper exists (resultStream is set),
            // calling this method throws.
            if (resultStream != null)
            {
                throw new Exception("ReorganizePages must be first called method (with exception of PageCount)");
            }
            // A null array or one with fewer than two entries leaves the document unchanged.
            if (originalPageNumbers == null || originalPageNumbers.Length < 2) return;

            var outStream = new MemoryStream();
            var copypdf = new Document();
            var copy = new PdfCopy(copypdf, outStream);
            // PDF/A settings and output intents go on the copy before Open and before the first
            // imported page, matching the order that SetOutputIntents requires.
            PrepareForPdfA(copy);

            copypdf.Open();
            SetOutputIntents(copy, GetReader());


            for (int i = 1; i < originalPageNumbers.Length; i++)
            {
                copy.AddPage(copy.GetImportedPage(GetReader(), originalPageNumbers[i]));
            }
            copy.Close();
            // Closing the reader and setting it to null makes the next GetReader open the
            // reordered bytes stored below, because pdfBytes comes first in its source order.
            reader.Close();
            reader = null;
            resultStream = outStream;
            // MemoryStream.ToArray still returns the content after the stream is closed, so the
            // bytes are read after copy.Close.
            pdfBytes = outStream.ToArray();
        }

        /// <summary>
        /// Writes a fresh document containing a single empty page of the given size, in PDF points,
        /// to a new stream.
        /// </summary>
        public void AddNewPage(SizeF pageSize)
        {
            var outStream = new MemoryStream();
            var copypdf = new Document(new iTextSharp.text.Rectangle(pageSize.Width, pageSize.Height));
            var writer = PdfWriter.GetInstance(copypdf, outStream);

            copypdf.Open();
            writer.NewPage();
            writer.SetPageSize(new iTextSharp.text.Rectangle(0, 0, pageSize.Width, pageSize.Height));
            // Marking the page as not empty makes the writer emit it even though nothing was drawn
            // on it.
            writer.PageEmpty = true;
            writer.Close();
            copypdf.Close();
            reader.Close();
            reader = null;
            resultStream = outStream;
            // The result replaces pdfBytes and resultStream. After this the document consists only
            // of the page built here, and the reader is cleared so the next GetReader reads it.
            pdfBytes = outStream.ToArray();
        }

        public static byte[] GetExeResourceAsBytes(string strName)
        {
            using (Stream stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strName))
            {
                // The buffer is sized to the resource length and filled by one Read call.
                byte[] buffer = new byte[(int)stream.Length];
                stream.Read(buffer, 0, buffer.Length);
                return buffer;
            }
        }

        public void AddPagesFromPdf(byte[] pdf)
        {
            // Null page numbers make the full overload append every page of the given PDF.
            AddPagesFromPdf(pdf, null);
        }
        /// <summary>
        /// Append a new file to the current file.
        /// Typically this is used to add a credit page to a document.
        /// </summary>
        /// <param name="pdf">The PDF to append</param>
        /// <param name="pageNumbers">If not null only explizit pages from appended PDF are used</param>
        public void AddPagesFromPdf(byte[] pdf, int[] pageNumbers)
        {
            PdfReader tmpReader;

            // When nothing has been edited yet, a separate reader is opened from the same source
            // as GetReader, following the same bytes, opener, path order. It is used only to count
            // the current pages.
            if (resultStream == null)
            {
                // At this point the stamper is normally absent, so this call usually returns at
                // once.
                FinalizePdf();
                if (pdfBytes != null)
                {
                    tmpReader = new PdfReader(new RandomAccessFileOrArray(pdfBytes), null);
                }
                else if (fnOpenFileStrm != null)
                {
                    using (var s = fnOpenFileStrm(pdfFileName))
                    {
                        MemoryStream ms = new MemoryStream();
                        s.CopyTo(ms);
                        tmpReader = new PdfReader(ms.ToArray());
                    }
                }
                else
                {
                    tmpReader = new PdfReader(new RandomAccessFileOrArray(pdfFileName), null);
                }
            }
            else
            {
                // After an edit or rebuild, the cached reader itself supplies the page count.
                tmpReader = GetReader();
            }


            var outStream = new MemoryStream();
            var copypdf = new Document();

            var copy = new PdfCopy(copypdf, outStream);
            var append = new PdfReader(new RandomAccessFileOrArray(pdf), null);

            PrepareForPdfA(copy);

            copypdf.Open();

            // Output intents come from the current document and must be set before the first page
            // is copied.
            SetOutputIntents(copy, GetReader());


            // Copies pages 1 through the counted page total from GetReader, keeping the current
            // document's page order.
            for (int i = 1; i < tmpReader.NumberOfPages + 1; i++)
            {
                copy.AddPage(copy.GetImportedPage(GetReader(), i));
            }

            // With no explicit list, a list of 1..N is built for the appended PDF. For example, 3
            // pages give {1, 2, 3}.
            if (pageNumbers == null)
            {
                pageNumbers = new int[append.NumberOfPages];
                for (int i = 0; i < append.NumberOfPages; i++)
                {
                    pageNumbers[i] = i + 1;
                }
            }
            // Explicit page numbers are imported in the given order, and a repeated number adds
            // that page again.
            for (int i = 0; i < pageNumbers.Length; i++)
            {
                copy.AddPage(copy.GetImportedPage(append, pageNumbers[i]));
            }
            append.Close();


            copy.Close();
            // The temporary reader is closed only when it is a separate object, so the cached
            // reader is not closed twice here.
            if (tmpReader != reader) tmpReader.Close();
            reader.Close();
            reader = null;
            resultStream = outStream;
            pdfBytes = resultStream.ToArray();
            // Unlike ReorganizePages, the reader is reopened at once on the merged bytes, so
            // further calls see all pages including the appended ones.
            reader = new PdfReader(new RandomAccessFileOrArray(pdfBytes), null);
        }

        #region IDisposable Members
        public void Dispose()
        {
            // Dispose only forwards to Close, so both have the same effect.
            Close();
        }

        public void Close()
        {
            // Any pending stamper output is written before the stream is released. After Close,
            // the file name and bytes are gone and GetResultPdfBytes returns null.
            FinalizePdf();
            this.pdfFileName = null;
            this.pdfBytes = null;
            if (resultStream != null)
            {
                resultStream.Dispose();
                resultStream = null;
            }
            if (reader != null)
                reader.Close();
        }

        #endregion

        public void FinalizePdf()
        {
            // Without a stamper there is nothing to flush, and the method returns.
            if (stamper == null) return;

            // Closing the stamper writes the final PDF into resultStream. The reader is closed
            // afterwards because the stamper no longer needs it.
            stamper.Close();
            GetReader().Close();
        }

        public byte[] GetResultPdfBytes()
        {
            FinalizePdf();
            // With no edits this returns the pdfBytes field itself. That is null when the instance
            // was built from a file name only.
            if (resultStream == null) return pdfBytes;

            return resultStream.ToArray();
        }

        /// <summary>
        /// Save as a file, or overwrite existing.
        /// </summary>
        [Obsolete]
        public void Save()
        {
            Save(File.WriteAllBytes);
        }

        public void Save(Action<string, byte[]> fnWriteAllBytes)
        {
            // Writes only when edits exist and a file name is set. Otherwise the call has no
            // effect.
            if (resultStream == null) return;
            if (string.IsNullOrEmpty(pdfFileName) == false)
            {
                Save(pdfFileName, fnWriteAllBytes);
                return;
            }
        }

        /// <summary>
        /// Save a specific file name.
        /// </summary>
        [Obsolete]
        public void Save(string fileName)
        {
            Save(fileName, File.WriteAllBytes);
        }

        /// <summary>
        /// Save a specific file name.
        /// </summary>
        public void Save(string fileName, Action<string, byte[]> fnWriteAllBytes)
        {
            // The stamper is flushed first so that resultStream holds the complete edited
            // document.
            FinalizePdf();
            if (resultStream != null)
            {
                byte[] result = GetResultPdfBytes();


                fnWriteAllBytes(fileName, result);

                return;
            }

            // Without edits the unchanged source is copied. The opener is tried first, then a
            // direct file copy that overwrites the target, and only when no file name is set are
            // the held bytes written.
            if (fnOpenFileStrm != null)
            {
                using (var s = fnOpenFileStrm(pdfFileName))
                {
                    MemoryStream ms = new MemoryStream();
                    s.CopyTo(ms);
                    fnWriteAllBytes(fileName, ms.ToArray());
                }
            }
            else
            {
                if (pdfFileName != null)
                {
                    File.Copy(pdfFileName, fileName, true);
                    return;
                }

                fnWriteAllBytes(fileName, pdfBytes);
            }
        }


        /// <summary>
        /// Creates a new PDF, scales the old image and places it to the new PDF.
        /// Returns the new PDF as Byte Array
        /// </summary>
        /// <param name="image"></param>
        /// <returns>byte[] with pdf content</returns>
        public static byte[] ConvertImageToPDF(Bitmap image)
        {
            // A one-page blank PDF embedded as a resource serves as the page template.
            var pdfHelper = new Pdf(Pdf.GetExeResourceAsBytes("garveLin.Net.Tools.Resources.BlankPagePdf.pdf"));
            var page = pdfHelper.Page(1);

            RectangleF rc = page.FullPageRectangle;

            // A 25 mm margin, about 70.87 points, is reserved on every side.
            float lrmargin = MMtoPdf(25);
            float tbmargin = MMtoPdf(25);
            float avWidth = rc.Width - 2 * lrmargin;
            float avHeight = rc.Height - 2 * tbmargin;
            float ratiox = (float)(avWidth) / (float)(image.Width);
            float ratioy = (float)(avHeight) / (float)(image.Height);
            // The smaller ratio keeps the aspect ratio and fits both dimensions. For a 595 x 842
            // page and a 1000 x 500 image, the available area is 453.3 x 700.3, ratiox is 0.453
            // and ratioy is 1.401, so the image is drawn at 453.3 x 226.6. Small images are scaled
            // up in the same way.
            float ratio = Math.Min(ratiox, ratioy);

            float fitwidth = (float)image.Width * ratio;
            float fitheight = (float)image.Height * ratio;

            // PDF y grows upwards, so the bottom edge is computed from the top margin. In the
            // example above this is 842 - 70.87 - 226.6 = 544.5, which puts the image at the
            // top-left of the margin box.
            page.DrawImage(image, lrmargin, rc.Height - tbmargin - fitheight, fitwidth, fitheight);

            // GetResultPdfBytes flushes the stamper before reading the output.
            return pdfHelper.GetResultPdfBytes();

        }

        /// <summary>
        /// Creates PdfImage from Image File
        /// </summary>
        /// <param name="imageFileBytes"></param>
        /// <returns></returns>
        public static iTextSharp.text.Image CreatePdfImage(byte[] imageFileBytes)
        {
            // iTextSharp detects the image format from the byte content.
            return iTextSharp.text.Image.GetInstance(imageFileBytes);
        }
        public enum PdfImageColorMode
        {
            /// <summary>
            /// Selects how many components CreatePdfImage writes: one for BlackWhite and Gray,
            /// three for RGB. RGBA is converted through SkiaSharp instead.
            /// </summary>
            BlackWhite = 0,
            Gray = 1,
            RGB = 2,
            RGBA = 3,
            /// <summary>
            /// These names are aliases with the same numeric values as RGB and RGBA.
            /// </summary>
            FullyColored = RGB,
            AlphaBlended = RGBA,
        }

        /// <summary>
        /// Converts bitmap to raw buffer that will then be converted to a pdf image.
        /// The bitmap is read in format Format32bppArgb, where each pixel is laid
        /// in memory in order BGRA.
        /// </summary>
        /// <param name="bm"></param>
        /// <returns></returns>
        static public iTextSharp.text.Image CreatePdfImage(Bitmap bm, PdfImageColorMode colorMode)
        {
            try
            {

                // Alpha-carrying images are converted to an SKBitmap and passed to iTextSharp,
                // which skips the manual byte packing below.
                if (colorMode == PdfImageColorMode.RGBA)
                {
                    return iTextSharp.text.Image.GetInstance(bm.ToSKBitmap(), null);
                }

                int width = bm.Width;
                int height = bm.Height;

                // Output bytes per row: width for one-component modes, width * 3 for RGB. For a
                // width of 10, RGB row 2 starts at offset 60.
                int padded = width;
                if (colorMode == PdfImageColorMode.RGB)
                    padded = width * 3;

                BitmapData bd = null;


                byte[] bytes = new byte[(padded) * height * 2];
                try
                {
                    // Locking as Format32bppArgb gives four bytes per pixel, stored in memory as
                    // B, G, R, A, whatever the bitmap's own pixel format.
                    bd = bm.LockBits(new System.Drawing.Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
                    // One row buffer holds a full stride, which can be longer than width * 4
                    // because of row padding. The whole stride is copied for each row.
                    var unpaddedRgbLineBuffer = new byte[(bd.Stride)];
                    for (int i = 0; i < height; ++i)
                    {
                        Marshal.Copy(new IntPtr(bd.Scan0.ToInt64() + i * bd.Stride), unpaddedRgbLineBuffer, 0, bd.Stride);
                        int lineStartPos = i * padded;
                        switch (colorMode)
                        {
                            case PdfImageColorMode.BlackWhite:

                                // Uses the first byte of each pixel, which is the blue channel.
                                // For example, a value of 200 becomes 0xFF (white) and 128 becomes
                                // 0x00.
                                for (int x = 0; x < width; ++x)
                                {
                                    // Black
                                    if (unpaddedRgbLineBuffer[(((x * 4))) + 0] > 128)
                                        bytes[lineStartPos + x] = (byte)0xFF;
                                    else
                                        bytes[lineStartPos + x] = (byte)0x00;
                                }
                                break;
                            case PdfImageColorMode.Gray:

                                for (int x = 0; x < width; ++x)
                                {
                                    // Gray mode also takes the blue byte directly as the gray
                                    // level, without weighting the other channels.
                                    bytes[lineStartPos + x] = unpaddedRgbLineBuffer[(x * 4)];
                                }
                                break;
                            case PdfImageColorMode.RGB:
                                int bytesCounter = 0;
                                // The source index steps four bytes per pixel while the
                                // destination advances three, turning BGRA into packed RGB.
                                for (int x = 0; x < width * 4; x += 4)
                                {
                                    // for our 32bit pixel format the bytes are laid like: BGRA in memory
                                    bytes[lineStartPos + bytesCounter] = unpaddedRgbLineBuffer[x + 2];//red
                                    bytes[lineStartPos + bytesCounter + 1] = unpaddedRgbLineBuffer[x + 1];//green
                                    bytes[lineStartPos + bytesCounter + 2] = unpaddedRgbLineBuffer[x + 0];//blue
                                    bytes[lineStartPos + bytesCounter + 3] = unpaddedRgbLineBuffer[x + 3];//alpha
                                    bytesCounter += 3;
                                }
                                break;
                        }
                    }
                }
                finally
                {
                    bm.UnlockBits(bd);
                }

                // A raw image is built with 3 components for RGB and 1 otherwise, always at 8 bits
                // per component.
                return iTextSharp.text.Image.GetInstance(width, height, colorMode == PdfImageColorMode.RGB ? 3 : 1, 8, bytes);
            }
            catch (Exception)
            {
            }
            // Any exception during conversion ends here, so callers receive null instead of an
            // exception.
            return null;
        }


        /// <summary>
        /// this is for C# version that uses a stream instead of a filename so that it can be
        /// a webservice (a file opened under the folder being monitored results in some very
        /// funky results such as corrupt files).
        /// </summary>
        /// <param name="inputFileNames">A string array with filenames </param>
        [Obsolete("use method with stream open function instead")]
        static public byte[] CombinePDFs(string[] inputFileNames)
        {

            // Output goes to a memory stream whose bytes are returned after the combine finishes.
            var memStream = new MemoryStream();

            CombinePDFs(inputFileNames, memStream);
            return memStream.ToArray();

        }

        static public byte[] CombinePDFs(string[] inputFileNames, Func<string, Stream> fnOpenFileStream)
        {
            var memStream = new MemoryStream();

            CombinePDFs(inputFileNames, fnOpenFileStream, memStream);
            return memStream.ToArray();
        }

        static public byte[] CombinePDFsWithProtectPassword(string[] inputFileNames, Func<string, Stream> fnOpenFileStream, string protectPassword)
        {
            var memStream = new MemoryStream();

            CombinePDFs(inputFileNames, fnOpenFileStream, memStream, protectPassword);
            return memStream.ToArray();

        }


        /// <summary>
        /// Combines a number of PDF's
        /// </summary>
        /// <param name="inputFileNames"></param>
        /// <param name="outputFileName"></param>
        [Obsolete("use method with stream open function instead")]
        static public void CombinePDFs(string[] inputFileNames, string outputFileName)
        {
            using (FileStream stream = new FileStream(outputFileName, FileMode.Create, FileAccess.Write))
            {
                CombinePDFs(inputFileNames, stream);
            }
        }

        static public void CombinePDFs(string[] inputFileNames, Func<string, Stream> fnOpenFileStream, string outputFileName)
        {
            using (FileStream stream = new FileStream(outputFileName, FileMode.Create, FileAccess.Write))
            {
                CombinePDFs(inputFileNames, fnOpenFileStream, stream);
            }
        }

        static public void CombinePDFs(string[] inputFileNames, Func<string, Stream> fnOpenFileStream, string outputFileName, string protectPassword)
        {
            using (FileStream stream = new FileStream(outputFileName, FileMode.Create, FileAccess.Write))
            {
                CombinePDFs(inputFileNames, fnOpenFileStream, stream, protectPassword);
            }
        }

        [Obsolete("use method with stream open function instead")]
        static public void CombinePDFs(string[] inputFileNames, System.IO.Stream outStream)
        {
            // Default opener that reads each name from disk with read sharing, so other readers of
            // the same file are not blocked.
            CombinePDFs(inputFileNames, OpenFileStream, outStream);
        }
        private static Stream OpenFileStream(string fileName)
        {
            return new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read);
        }

        static public void CombinePDFs(string[] inputFileNames, Func<string, Stream> fnOpenFileStreamStream, Stream outStream)
        {
            CombinePDFs(inputFileNames, fnOpenFileStreamStream, outStream, null);
        }

        static public void CombinePDFs(string[] inputFileNames, Func<string, Stream> fnOpenFileStreamStream, Stream outStream, string protectPassword)
        {
            // Every CombinePDFs overload that takes file names ends in this method. The copy
            // writes to outStream, and document and copy are disposed even if an input fails.
            using (var document = new Document())
            {
                using (var copy = new PdfCopy(document, outStream))
                {
                    var firstDoc = true;
                    PrepareForPdfA(copy);

                    // A non-empty password sets the owner password, with a null user password and
                    // 128-bit strength. The listed permissions allow printing, screen readers,
                    // form filling and copying.
                    if (protectPassword != null && protectPassword != "")
                    {
                        var permissions = PdfWriter.AllowPrinting
                                          | PdfWriter.AllowScreenReaders
                                          | PdfWriter.AllowFillIn
                                          | PdfWriter.AllowCopy;
                        copy.SetEncryption(null, Encoding.UTF8.GetBytes(protectPassword), permissions, true);
                    }

                    document.Open();
                    foreach (var inputFileName in inputFileNames)
                    {
                        using (var stream = fnOpenFileStreamStream(inputFileName))
                        {

                            // Inputs shorter than 1024 bytes are skipped without error. Reading
                            // Length requires the opener to return a seekable stream.
                            if (stream.Length < 1024) continue;

                            byte[] password = null;

                            if (protectPassword != null && protectPassword != "")
                            {
                                // The same password is passed when reading each input, so inputs
                                // protected with that password can be opened.
                                password = Encoding.UTF8.GetBytes(protectPassword);
                            }

                            using (var reader = new PdfReader(new RandomAccessFileOrArray(stream, true),
                                                    password))
                            {
                                // PdfVersion is the minor version digit as a character. Anything
                                // above '4' only writes a trace warning, and the file is still
                                // combined.
                                if (reader.PdfVersion > '4')
                                {
                                    // 4 = PDF/A-1b Konform Version
                                    Trace.WriteLine("Warning: Pdf.CombinePDFs: possible PDF/A violation: input pdf version = 1." + reader.PdfVersion + " instead of PDF/A-1b compliant 1.4:" + inputFileName);
                                }

                                // Output intents are taken from the first readable input only and
                                // set before its first page is copied.
                                if (firstDoc)
                                {
                                    SetOutputIntents(copy, reader);
                                    firstDoc = false;
                                }


                                for (var i = 1; i <= reader.NumberOfPages; i++)
                                {
                                    copy.AddPage(copy.GetImportedPage(reader, i));
                                }

                                // Releasing the reader from the copy lets imported data be freed
                                // before the next file is processed.
                                copy.FreeReader(reader);

                            }
                        }
                    }
                    copy.Close();
                    document.Close();
                }
            }
        }


        /// <summary>
        /// Sets the PDF/A output intents in the target document, if not yet present: function is idempotent
        /// </summary>
        /// <param name="dest"></param>
        /// <param name="src"></param>
        private static void SetOutputIntents(PdfCopy dest, PdfReader src)
        {
            // set Output intents: PDF/A
            if (!dest.SetOutputIntents(src, false)) // have to set them before first page copy
            {
                // if the source document does not provide them, set them to a default

                if (srgb == null)
                {
                    // Copy from http://www.color.org/ICC1V42_2006-05.pdf
                    Stream belieb = (typeof(Pdf)).Assembly.GetManifestResourceStream("garveLin.Net.Tools.Resources.srgb.icc");
                    // The profile is read once with a single Read into a buffer sized to the
                    // resource length, then cached in the static field.
                    srgb = new byte[belieb.Length];
                    belieb.Read(srgb, 0, srgb.Length);
                }
                // Used only when the source has no output intents: an sRGB IEC61966-2.1 profile is
                // registered as the default.
                dest.SetOutputIntents("sRGB", null, "http://www.color.org", "sRGB IEC61966-2.1", iTextSharp.text.pdf.IccProfile.GetInstance(srgb));
            }
        }


        /// <summary>
        /// Appends given pde to the given stream
        /// </summary>
        /// <param name="inputDocuments"></param>
        /// <param name="outStream"></param>
        static public void CombinePDFs(byte[][] inputDocuments, System.IO.Stream outStream)
        {
            // Unlike the file-based overloads, this one reads from byte arrays and does not wrap
            // document or copy in using blocks.
            var document = new Document();
            var copy = new PdfCopy(document, outStream);
            var firstDoc = true;
            PrepareForPdfA(copy);

            document.Open();
            foreach (var pdfData in inputDocuments)
            {
                // Null entries and arrays under 100 bytes are skipped.
                if (pdfData != null && pdfData.Length >= 100)
                {
                    var reader = new PdfReader(new RandomAccessFileOrArray(pdfData), null);
                    if (firstDoc)
                    {
                        SetOutputIntents(copy, reader);
                        firstDoc = false;
                    }


                    for (var i = 1; i <= reader.NumberOfPages; i++)
                    {
                        copy.AddPage(copy.GetImportedPage(reader, i));
                    }
                    reader.Close();
                }
            }
            copy.Close();
        }

        static private void PrepareForPdfA(PdfCopy target)
        {
            // Sets PDF/A-1a conformance, creates XMP metadata and marks the output as tagged.
            // Every caller runs this before Document.Open.
            target.PdfxConformance = PdfWriter.PDFA1A;
            target.CreateXmpMetadata();
            target.SetTagged();
        }

        /// <summary>
        /// Copies the listed pages of a file on disk, in the order given and including repeats,
        /// into a new PDF/A document and returns its bytes.
        /// </summary>
        static public byte[] GetPartialPDF(string inputFileName, int[] pages)
        {
            var memStream = new MemoryStream();

            var document = new Document();
            var copy = new PdfCopy(document, memStream);
            PrepareForPdfA(copy);

            document.Open();

            using (Stream stream = new FileStream(inputFileName, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                PdfReader reader = new PdfReader(new RandomAccessFileOrArray(stream, true), null);
                foreach (int pagenr in pages)
                {
                    // The first loop pass always matches pages[0], so output intents are set
                    // before the first page. An empty array copies nothing.
                    if (pagenr == pages[0])
                    {
                        SetOutputIntents(copy, reader);
                    }
                    copy.AddPage(copy.GetImportedPage(reader, pagenr));
                }
                reader.Close();
            }

            copy.Close();

            return memStream.ToArray();
        }

        /// <summary>
        /// Returns Path to TrueType Font File, given font name (from GDI)
        /// </summary>
        /// <param name="font"></param>
        /// <returns></returns>
        internal static string GetTTFFontFileFromName(string font)
        {
            try
            {
                // The lookup key is lowercased. If nothing matches, this lowercased name is
                // returned, or the input itself if an exception occurs before this line.
                font = font.ToLower(); //x Optimierung

                // build Dictionary only once -> optimization
                if (pdfFontNameToTrueTypeFontPath == null)
                {
                    pdfFontNameToTrueTypeFontPath = new Dictionary<string, string>();
                    // Reads the system font registrations, where each value name is a display name
                    // and each value is a file name under the Windows fonts folder.
                    var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Fonts");

                    foreach (string key2 in key.GetValueNames())
                    {
                        try
                        {
                            // Only entries whose names end in "(TrueType)" are used. Every other
                            // font entry is skipped.
                            if (!key2.EndsWith("(TrueType)"))
                            {
                                continue;
                            }
                            // Removes the 10-character "(TrueType)" suffix and trailing spaces, so
                            // "Arial Bold (TrueType)" becomes the key "arial bold".
                            var fontInGerman = key2.Substring(0, key2.Length - 10).TrimEnd().ToLowerInvariant();
                            // The file path is built from the WINDIR environment variable, the
                            // fonts folder and the registry value.
                            var pdfFontName = Environment.GetEnvironmentVariable("WINDIR") + @"\fonts\" + key.GetValue(key2);
                            // The first registration of a name wins, and later duplicates are
                            // ignored.
                            if (!pdfFontNameToTrueTypeFontPath.ContainsKey(fontInGerman))
                            {
                                pdfFontNameToTrueTypeFontPath.Add(fontInGerman, pdfFontName);

                                // remove style for a sec
                                var fontFamParts = fontInGerman.Split(' ');
                                // Builds a second key by joining the non-style words without
                                // spaces and appending the style words after a comma. For example,
                                // "times new roman bold" becomes "timesnewroman,bold", and "arial"
                                // stays "arial".
                                var fam = "";
                                var extras = "";
                                foreach (var fontFamPart in fontFamParts)
                                {
                                    if (fontFamPart == "bold" || fontFamPart == "italic")
                                        extras += fontFamPart; // Bold or italic values are appended at the end of the token so that they do not hinder possible family names
                                    else
                                        fam += fontFamPart;
                                }
                                if (extras.Length > 0)
                                {
                                    fam = fam + "," + extras;
                                }
                                // add family name alone, for first matches
                                if (!pdfFontNameToTrueTypeFontPath.ContainsKey(fam))
                                {
                                    // The derived key is added only if no earlier entry used it,
                                    // so an exact display name takes precedence.
                                    pdfFontNameToTrueTypeFontPath.Add(fam, pdfFontName);
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                }
                string fontFileName = null;
                // A found path is returned only when the file exists. Otherwise the lowercased
                // name is returned.
                if (pdfFontNameToTrueTypeFontPath.TryGetValue(font, out fontFileName))
                {
                    if (File.Exists(fontFileName))
                    {
                        font = fontFileName;
                    }
                }
            }
            catch
            {

            }
            return font;
        }

        /// <summary>
        /// Liefert true, wenn der Body (max. erste Seite) leer ist, das heißt fast leer - es duerfen keine Textelemente sein,
        /// nur Bilder und Rechtecke, sowie die entsprechende PDF Grafics commands q,Q,re,cm,W und n
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public static bool isEmptyPdf(string path)
        {
            PdfReader reader = null;
            try
            {
                // Only a single-page PDF can count as empty. More than one page returns false
                // straight away.
                reader = new PdfReader(path);
                if (reader.NumberOfPages > 1) return false;

                var content = reader.GetPageContent(1);
                // only works when content is ASCII, which in case of empty site is
                var contentString = ASCIIEncoding.ASCII.GetString(content);
                // Page content longer than 2048 characters is treated as not empty without
                // inspecting it.
                if (contentString.Length > 2048) return false;
                // The content is split on line feeds only. A line ending in a carriage return
                // matches none of the allowed entries, so such content gives false.
                var lines = contentString.Split('\n');
                foreach (var l in lines)
                {
                    // Allowed lines are graphics state, colour space, save and restore, clipping,
                    // a single image draw, blank lines, rectangles and matrix changes. Any other
                    // operator, including text, makes the page non-empty.
                    if (l != "/GS1 gs"
                        && l != "/CS1 cs"
                        && l != "q"
                        && l != "Q"
                        && l != "W n"
                        && l != "/I1 Do"
                        && l != ""
                        && !l.EndsWith(" re")
                        && !l.EndsWith(" cm")
                       )
                    {
                        return false;
                    }
                }
                return true;
            }
            catch (Exception) // Assume corrupt PDFs to be empty
            {
                // A PDF that cannot be read or parsed is reported as empty.
                return true;
            }
            finally
            {
                if (reader != null)
                    reader.Close();
            }
        }

        public interface IPdfSplitClassificator
        {
            string ResultName { get; set; }
            /// <summary>
            /// The list of all fragments on the page is passed so that a classificator can look for
            /// related fragments, such as a value next to a key.
            /// </summary>
            MatchedClassificator Match(IFoundTextFragment frag, List<IFoundTextFragment> allItems);

            /// <summary>
            /// Replaces the regex used to filter or extract the matched text.
            /// </summary>
            void SetRegExCondition(string pattern);
        }
        public static IPdfSplitClassificator CreateRegExTextMatchClassificator(string pattern, string resultName)
        {
            // Matches any allowed fragment on a page whose text matches the pattern.
            return new PdfSplitRegExTextMatchClassificator(resultName, pattern);
        }
        abstract class PdfSplitClassificatorBase : IPdfSplitClassificator
        {
            protected PdfSplitClassificatorBase(string ResultName)
            {
                this.ResultName = ResultName;
            }
            public string ResultName { get; set; }

            public Regex regex;
            public bool Matched;

            /// <summary>
            /// Without a regex the whole fragment text is returned. Otherwise the first capture
            /// group is returned if the pattern has one, else the whole match, and null when
            /// nothing matches. For example, "Nr\. (\d+)" on "Invoice Nr. 4711" gives "4711".
            /// </summary>
            protected string RegExMatch(IFoundTextFragment frag)
            {
                if (regex == null)
                    return frag.Text;
                var match = regex.Match(frag.Text);
                if (match.Success)
                {
                    if (match.Groups.Count > 1)
                    {
                        return match.Groups[1].Value;
                    }
                    return match.Value;
                }
                return null;
            }

            /// <summary>
            /// The base version matches nothing. Subclasses override this method or the
            /// two-argument one.
            /// </summary>
            public virtual MatchedClassificator Match(IFoundTextFragment frag)
            {
                return null;
            }
            /// <summary>
            /// By default the page list is ignored and the call is forwarded to the single-fragment
            /// Match.
            /// </summary>
            public virtual MatchedClassificator Match(IFoundTextFragment frag, List<IFoundTextFragment> allItems)
            {
                return Match(frag);
            }

            public void SetRegExCondition(string pattern)
            {
                regex = new Regex(pattern);
            }
        }
        class PdfSplitRegExTextMatchClassificator : PdfSplitClassificatorBase
        {

            internal PdfSplitRegExTextMatchClassificator(string ResultName, string pattern)
                : base(ResultName)
            {
                // The regex is set at construction, so this classificator always filters by the
                // pattern.
                SetRegExCondition(pattern);
            }

            public override MatchedClassificator Match(IFoundTextFragment frag)
            {
                // A fragment matches whenever the regex finds something, wherever it is on the
                // page. The extracted value becomes ResultValue.
                var match = RegExMatch(frag);
                if (match != null)
                {
                    return new MatchedClassificator() { PageNumber = frag.PageNumber, classificator = this, ResultValue = match, fragment = frag };
                }
                return null;
            }
        }
        class PdfSplitRectangularClassificator : PdfSplitClassificatorBase
        {
            public LocationMatcher locationMatcher;

            internal PdfSplitRectangularClassificator(string ResultName, LocationMatcher locationMatcher)
                : base(ResultName)
            {
                this.locationMatcher = locationMatcher;
            }

            public override MatchedClassificator Match(IFoundTextFragment frag)
            {
                // Blank fragments are rejected before the location test.
                if (string.IsNullOrWhiteSpace(frag.Text)) return null;

                // The location test comes first. Only fragments inside the match area are checked
                // against the optional regex.
                if (locationMatcher.Matches(frag.Bounds))
                {
                    var match = RegExMatch(frag);
                    if (match != null)
                    {
                        return new MatchedClassificator() { PageNumber = frag.PageNumber, classificator = this, ResultValue = match, fragment = frag };
                    }

                }
                return null;
            }
            public PointF Location { get { return locationMatcher.rect.Location; } }
        }

        class PdfSplitKeyValueRelativePositionClassificator : PdfSplitClassificatorBase
        {
            /// <summary>
            /// Text of the key fragment that positions the value search, and whether it must match
            /// exactly or only be contained.
            /// </summary>
            internal string KeyText;
            internal bool ExactTextMatches;
            internal RectangleF RelativeValueMatchRect;
            internal enLocationMatchMode locationMatchMode;
            internal enPdfBlockLevelFlags pdfBlockLevelFlags;
            public PdfSplitKeyValueRelativePositionClassificator(string ResultName,
                                                                string KeyText,
                                                                bool ExactTextMatches,
                                                                RectangleF RelativeValueMatchRect,
                                                                enLocationMatchMode locationMatchMode,
                                                                 enPdfBlockLevelFlags pdfBlockLevelFlags)
                : base(ResultName)
            {
                this.KeyText = KeyText;
                this.ExactTextMatches = ExactTextMatches;
                this.RelativeValueMatchRect = RelativeValueMatchRect;
                this.locationMatchMode = locationMatchMode;
                this.pdfBlockLevelFlags = pdfBlockLevelFlags;
            }
            public override MatchedClassificator Match(IFoundTextFragment keyFrag, List<IFoundTextFragment> allItems)
            {

                // Only text ranges and marked text blocks can serve as the key fragment.
                if (!(keyFrag is FoundTextRange || keyFrag is FoundMarkedTextBlock))
                    return null;

                if (keyFrag.MatchText(KeyText, ExactTextMatches))
                {
                    // The value area is the relative rectangle placed at the key's top-left,
                    // widened for tolerance. For a key at (100, 200) with font size 10 and a
                    // relative rectangle (50, 0, 40, 12), the area is x 145, y 199, width 60,
                    // height 13.
                    var matchrect = new RectangleF(
                        keyFrag.Bounds.Left + RelativeValueMatchRect.Left - keyFrag.FontSize * 0.5f,
                        keyFrag.Bounds.Top + RelativeValueMatchRect.Top - keyFrag.FontSize * 0.1f,
                        RelativeValueMatchRect.Width * 1.5f,
                        RelativeValueMatchRect.Height + keyFrag.FontSize * 0.1f);
                    var matcher = new LocationMatcher()
                    {
                        rect = matchrect,
                        locationMatchMode = locationMatchMode
                    };
                    // Returns the first fragment, in page order, that is allowed at the configured
                    // block level, lies in the area and passes the regex. ResultValue is the whole
                    // text of that fragment.
                    foreach (var frag in allItems)
                    {
                        if (
                            IsFragAllowed(frag, pdfBlockLevelFlags)
                            && matcher.Matches(frag.Bounds) && RegExMatch(frag) != null)
                        {
                            return new MatchedClassificator() { PageNumber = frag.PageNumber, classificator = this, ResultValue = frag.Text, fragment = frag };
                        }
                    }
                }
                return null;
            }
            public PointF ValueLocationRelativeOffset { get { return RelativeValueMatchRect.Location; } }
        }

        private class LocationMatcher
        {
            public RectangleF rect;
            public enLocationMatchMode locationMatchMode;

            internal bool Matches(RectangleF bounds)
            {
                // BoundingRect needs the whole fragment bounds inside the rectangle.
                if (locationMatchMode == enLocationMatchMode.BoundingRect && rect.Contains(bounds))
                    return true;
                if (locationMatchMode == enLocationMatchMode.ContainsLeftTop && rect.Contains(bounds.Location))
                    return true;
                if (locationMatchMode == enLocationMatchMode.LeftTop)
                {
                    // LeftTop uses the sum of the x and y distances between the top-left corners
                    // and compares it with the rectangle height. For example, with a rectangle at
                    // (100, 200) of height 12, a fragment at (105, 204) gives 9 < 12, so it
                    // matches.
                    var distanceX = Math.Abs(bounds.Left - rect.Left);
                    var distanceY = Math.Abs(bounds.Top - rect.Top);
                    if (distanceX + distanceY < rect.Height)
                        return true;
                }
                // Center tests whether the rectangle contains the fragment's top-left location.
                if (locationMatchMode == enLocationMatchMode.Center && rect.Contains(bounds.Location))
                    return true;
                return false;
            }
        }

        public IPdfSplitClassificator CreateRectangularClassificator(
            int PageNumber,
            string searchedText,
            string resultName,
            bool exactTextMatches,
            float tolerance,
             enLocationMatchMode locationMatchMode,
             enPdfBlockLevelFlags pdfBlockLevelFlags
            )
        {
            // Looks at the given page and uses the first fragment that is allowed and whose text
            // matches as a template. The tolerance rectangle around it becomes the match area, and
            // null is returned if no fragment matches.
            var pdf = this.GetReader();

            foreach (var frag in EnumeratePdfPagecontent(pdf, PageNumber))
            {
                if (IsFragAllowed(frag, pdfBlockLevelFlags) && frag.MatchText(searchedText, exactTextMatches))
                {
                    return new PdfSplitRectangularClassificator(resultName, CreateMatchRect(frag, tolerance, locationMatchMode));
                }
            }

            return null;
        }

        public static IPdfSplitClassificator CreateRectangularClassificator(
RectangleF matchRect,
string resultName,
bool exactTextMatches,
enLocationMatchMode locationMatchMode
)
        {

            // Builds the location matcher directly from a caller-supplied rectangle in page
            // coordinates.
            return new PdfSplitRectangularClassificator(resultName, new LocationMatcher() { locationMatchMode = locationMatchMode, rect = matchRect });
        }

        public IPdfSplitClassificator CreateKeyValueRelativeClassificator(
                int PageNumber,
                string searchedKeyText,
                string searchedValueText,
            string resultName,
            bool exactTextMatches,
            float tolerance,
enLocationMatchMode locationMatchMode,
enPdfBlockLevelFlags pdfBlockLevelFlags
)
        {

            var pdf = this.GetReader();
            IFoundTextFragment originKey = null;
            IFoundTextFragment originValue = null;
            // The loop remembers the most recent fragment that matches the key text and the one
            // that matches the value text. A single fragment can satisfy both.
            foreach (var frag in EnumeratePdfPagecontent(pdf, PageNumber))
            {
                if (frag == null) continue;
                if (string.IsNullOrWhiteSpace(frag.Text)) continue;

                if (frag is FoundTextRange || frag is FoundMarkedTextBlock)
                {

                    if (frag.MatchText(searchedKeyText, exactTextMatches))
                    {
                        originKey = frag;
                    }
                    if (frag.MatchText(searchedValueText, exactTextMatches))
                    {
                        originValue = frag;
                    }

                    // As soon as both are known, the value's offset from the key is recorded so
                    // the value can be found near the same key on other pages. If the page ends
                    // first, null is returned.
                    if (originKey != null && originValue != null)
                    {
                        // Moving the value rectangle by minus the key's top-left gives a
                        // key-relative rectangle. For a key at (100, 200) and a value at (160,
                        // 200, 40, 12), this gives (60, 0, 40, 12).
                        var relativeValueMatchRect = originValue.Bounds;
                        relativeValueMatchRect.Offset(-originKey.Bounds.Left, -originKey.Bounds.Top);
                        return new PdfSplitKeyValueRelativePositionClassificator(resultName, searchedKeyText, exactTextMatches, relativeValueMatchRect, locationMatchMode, pdfBlockLevelFlags);
                    }
                }
            }

            return null;
        }

        private static LocationMatcher CreateMatchRect(IFoundTextFragment frag, float tolerance, enLocationMatchMode locationMatchMode)
        {
            // The horizontal margin is 0.6 times the font size times the tolerance, and the
            // vertical margin is the full font size times the tolerance. For font size 10,
            // tolerance 1 and bounds (100, 200, 50, 10), the result is (94, 190, 62, 30).
            var tr = frag.FontSize * 0.6f * tolerance;
            var ver = frag.FontSize * tolerance;
            var ret = new LocationMatcher()
            {
                locationMatchMode = locationMatchMode
            };
            ret.rect = new RectangleF(frag.Bounds.Left - tr, frag.Bounds.Top - ver, frag.Bounds.Width + tr * 2, frag.Bounds.Height + ver * 2);
            return ret;
        }

        public class MatchedClassificator
        {
            /// <summary>
            /// The name is read from the classificator that produced the match, so that field must
            /// be set.
            /// </summary>
            public string ResultName { get { return classificator.ResultName; } }
            public IPdfSplitClassificator classificator;
            public string ResultValue;
            public int PageNumber;
            public IFoundTextFragment fragment;
        }
        public IEnumerable<MatchedClassificator> FindMatches(List<IPdfSplitClassificator> searchedElements,
                                                        enPdfBlockLevelFlags pdfBlockLevel)
        {
            // -1 as the end page means the last page. Pages are scanned from 1 with step 1.
            return FindMatches(searchedElements, pdfBlockLevel, 1, -1, 1);
        }

        public IEnumerable<MatchedClassificator> FindMatches(List<IPdfSplitClassificator> searchedElements,
                                                        enPdfBlockLevelFlags pdfBlockLevel,
                                                        int startPage, int endPage, int pageStep)
        {
            // This is an iterator, so the reader access and the argument checks below run only
            // when the result is first enumerated, not when the method is called.
            var pdf = this.GetReader();

            if (startPage < 1) throw new MimevelException("startPage muss größer gleich 1 sein");
            if (pageStep < 1) throw new MimevelException("pageStep muss größer gleich 1 sein");

            if (endPage == -1)
                endPage = pdf.NumberOfPages;

            // For example, startPage 2, endPage 7 and pageStep 2 scan pages 2, 4 and 6.
            for (int pageNo = startPage; pageNo <= endPage; pageNo += pageStep)
            {
                // Each page's fragments are put in a list once, so every classificator sees the
                // same complete list for related-fragment searches.
                var items = EnumeratePdfPagecontent(pdf, pageNo).ToList();
                foreach (var frag in items)
                {
                    if (IsFragAllowed(frag, pdfBlockLevel))
                    {
                        foreach (var c in searchedElements)
                        {
                            if (c != null)
                            {
                                // Every allowed fragment is offered to every non-null
                                // classificator, so one fragment can produce several matches and
                                // one classificator can match many times.
                                var ret = c.Match(frag, items);
                                if (ret != null)
                                {
                                    yield return ret;
                                }
                            }
                        }
                    }
                }
            }
        }
        internal static bool IsFragAllowed(IFoundTextFragment frag, enPdfBlockLevelFlags pdfBlockLevel)
        {
            // Each fragment type is checked against its own flag bit. Fragments of any other type
            // are never allowed.
            if (frag is FoundTextRange)
                return (pdfBlockLevel & enPdfBlockLevelFlags.TextFragment) != 0;
            else if (frag is FoundText)
                return (pdfBlockLevel & enPdfBlockLevelFlags.TextBlock) != 0;
            else if (frag is FoundMarkedTextBlock)
                return (pdfBlockLevel & enPdfBlockLevelFlags.MarkedTextBlock) != 0;
            return false;
        }

        [Flags]
        public enum enPdfBlockLevelFlags
        {
            TextFragment = 0, // this is the finest grained block level
            TextBlock = 1,
            MarkedTextBlock = 2, // a structured text block 
        }

        /// <summary>
        /// Match Location, using differrent sematics as required by users
        /// Default: BoundingRect
        /// </summary>
        public enum enLocationMatchMode
        {
            /// <summary>
            /// Both searched Rectangle has to fully contain Bounds rect of text fragment
            /// </summary>
            BoundingRect,

            /// <summary>
            /// Matches when the top-left corners are closer, by x plus y distance, than the
            /// rectangle height.
            /// </summary>
            LeftTop,

            Center,
            /// <summary>
            /// Searched rectangle has to Contain LeftTop location of bounds rect
            /// </summary>
            ContainsLeftTop
        }

        /// <summary>
        /// Iterates over all text fragments in the given PDF file, giving the Text Fragment, 
        /// the surrounding block Text (or Table row or cell TExt content), and the document page number
        /// Warning:
        /// - Only simple text arrays are guaranteed to report the correct surrounding text fragment
        /// - Text that is generated outside text blocks (i.e. BT/ET pairs) outside should be avoided.
        /// - This function does NOT parse all content streams, but only those that are used by the current Page
        /// - This function does NOT parse embedded XObject graphics, must be parsed by user at the moment
        /// </summary>
        private IEnumerable<IFoundTextFragment> EnumeratePdfPagecontent(PdfReader reader, int pageNumber)
        {
            // Uses only the page's own content streams and resources, decoded and joined into one
            // byte array before parsing.
            var pageDict = reader.GetPageN(pageNumber);
            var resources = pageDict.GetAsDict(PdfName.Resources);

            PdfObject contentsRef = pageDict.Get(PdfName.Contents);
            if (pageDict == null) return new IFoundTextFragment[0];

            SimplePdfDocumentContentParser parser = new SimplePdfDocumentContentParser(reader);

            var content = GetContentBytesFromPageContents(contentsRef);

            // The parser yields fragments for this page, tagged with the page number passed in.
            return parser.EnumerateTextElements(content, resources, pageNumber);
        }
        private partial class SimplePdfDocumentContentParser
        {
            /// <summary>
            /// Each parser is bound to one reader and is created anew for every page enumeration.
            /// </summary>
            public SimplePdfDocumentContentParser(PdfReader reader)
            {
                this.reader = reader;
            }

            private PdfReader reader;




            private PdfDictionary Resources = new PdfDictionary();
            /// <summary>
            /// Current text state, replaced on restore. SaveGS pushes copies of it onto GStack.
            /// </summary>
            private PdfGraphicsState GraphicsState = new PdfGraphicsState();
            private Stack<PdfGraphicsState> GStack = new Stack<PdfGraphicsState>();

            /// <summary>
            /// Position where the current text fragment starts. ShowText treats negative x and y as
            /// not set yet.
            /// </summary>
            private PointF mTextStartLocation; // in drawing coordinates

            /// <summary>
            /// Fragments being filled while parsing. A new text part is added to both the open text
            /// range and the open marked block, if any.
            /// </summary>
            private FoundText currentTextPart;
            private FoundTextRange currentTextRange;
            private FoundMarkedTextBlock currentMarkedTextBlock;
            /// <summary>
            /// Output list. Completed text parts and text ranges are appended in the order they are
            /// finished.
            /// </summary>
            private List<IFoundTextFragment> items;

            internal class PdfGraphicsState
            {
                #region Text State
                /// <summary>
                /// Text matrix as a System.Drawing matrix: Elements[0..3] hold the scale and
                /// rotation, and OffsetX and OffsetY hold the position.
                /// </summary>
                internal Matrix TextMatrix = new Matrix();
                internal DocumentFont Font;
                internal float FontSize = 0;
                internal float CharacterSpacing = 0;
                internal float WordSpacing = 0;
                internal float HorizontalScaling = 1f;
                internal float SpaceWidth;

                private string mstrCurrentFont = "";
                Dictionary<String, DocumentFont> fontCache = new Dictionary<string, DocumentFont>();
                /// <summary>
                /// Line spacing used by MoveToNewLine, with a default of 10 until changed.
                /// </summary>
                internal float Leading = 10;
                internal PointF TextLineStartPosition;
                #endregion

                #region Text State
                /// <summary>
                /// Calculates the effective fontsize (scaling) using PDF Font Size + Change by Text Matrix
                /// </summary>
                internal float EffectiveFontSize
                {
                    get
                    {
                        // Multiplies the font size by the vertical scale of the text matrix. For
                        // example, a font size of 1 with a matrix scale of 12 gives 12.
                        return FontSize * TextMatrix.Elements[3];
                    }
                }

                /// <summary>
                /// Converts bytes to text of this font.
                /// </summary>
                internal string BytesToText(byte[] textBytes, int start, int length)
                {
                    // Subset fonts are decoded with the font's own encoding. Any other font, or no
                    // font at all, falls back to the system default encoding.
                    if (Font != null && Font.Subset)
                    {
                        if (start == 0 && length == textBytes.Length)
                            return PdfEncodings.ConvertToString(textBytes, Font.Encoding);

                        return PdfEncodings.ConvertToString(new ArraySegment<byte>(textBytes, 0, length).ToArray(), Font.Encoding);

                    }

                    return Encoding.Default.GetString(textBytes, start, length);
                }

                internal DocumentFont CreateDocumentFont(PrIndirectReference refFont)
                {
                    // Loads the font that the page resources reference by indirect reference.
                    return (DocumentFont)BaseFont.CreateFont(refFont);
                }

                /// <summary>
                /// Calculates the width of the given string (without scaling)
                /// </summary>
                /// <param name="text"></param>
                /// <returns></returns>
                internal float MeasureTextWidth(String text)
                {
                    float retWidth = 0;

                    for (int stringIndex = 0; stringIndex < text.Length; stringIndex++)
                    {
                        char ch = text[stringIndex];

                        // Glyph widths are in thousandths of text space, so a width of 500 at font
                        // size 10 gives 5 units. Character spacing, word spacing for spaces and
                        // horizontal scaling are then applied. A Font must already be set.
                        float w = Font.GetWidth(ch) / 1000.0f;

                        retWidth += ((w * FontSize
                            + CharacterSpacing + (ch == ' ' ? WordSpacing : 0.0f)) * HorizontalScaling);
                    }

                    return retWidth;
                }

                /// <summary>
                /// Sets a new font using the given Indirect reference for lookup in the PDF, caching returns fonts
                /// </summary>
                /// <param name="FontIndirectReference"></param>
                /// <returns></returns>
                internal bool SetFont(PrIndirectReference FontIndirectReference)
                {
                    // Selecting the current font again returns false and changes nothing. The
                    // return value tells whether the font changed.
                    if (mstrCurrentFont == FontIndirectReference.ToString())
                        return false;
                    // Fonts already loaded are taken from the cache, which Clone shares between
                    // the saved and current states.
                    if (fontCache.TryGetValue(FontIndirectReference.ToString(), out Font))
                    {
                        mstrCurrentFont = FontIndirectReference.ToString();
                        return true;
                    }
                    Font = CreateDocumentFont(FontIndirectReference);
                    mstrCurrentFont = FontIndirectReference.ToString();
                    fontCache.Add(FontIndirectReference.ToString(), Font);
                    // The space width is recorded when a font is loaded for the first time.
                    this.SpaceWidth = Font.GetWidth(@" ");
                    return true;
                }

                #endregion


                internal PdfGraphicsState Clone()
                {
                    // The text matrix is cloned, so translations on the active state do not move
                    // the saved one. The font cache is shared by reference, so fonts loaded later
                    // stay cached after a restore.
                    return new PdfGraphicsState()
                    {
                        Font = this.Font,
                        FontSize = this.FontSize,
                        TextMatrix = this.TextMatrix.Clone(),
                        CharacterSpacing = this.CharacterSpacing,
                        WordSpacing = this.WordSpacing,
                        HorizontalScaling = this.HorizontalScaling,
                        mstrCurrentFont = this.mstrCurrentFont,
                        fontCache = this.fontCache,
                        SpaceWidth = this.SpaceWidth,
                        Leading = Leading,
                        TextLineStartPosition = TextLineStartPosition
                    };
                }
            }

            #region LowLevel Pdf Helper Functions

            internal void SaveGS()
            {
                // Pushes a copy, which keeps the active state object unchanged and lets RestoreGS
                // swap the saved copy back in.
                GStack.Push(GraphicsState.Clone());
            }

            internal PdfGraphicsState RestoreGS()
            {
                var ret = GraphicsState;
                // Pops the saved state and makes it active again. An unbalanced restore on an
                // empty stack throws InvalidOperationException.
                var gp = GStack.Pop();
                GraphicsState = gp;
                return ret;
            }

            private string DecodeStringWithMoveCursor(PdfString pdfString)
            {
                // Decodes the string with the current font, then moves the text cursor by its
                // measured width, as showing text does.
                var bytes = pdfString.GetBytes();

                var ret = GraphicsState.BytesToText(bytes, 0, bytes.Length);
                var w = GraphicsState.MeasureTextWidth(ret);
                // Translate prepends by default, so the shift happens in text space and is scaled
                // by the text matrix.
                GraphicsState.TextMatrix.Translate(w, 0);

                return ret;
            }
            #endregion


            private void FinishCurrentTextPart()
            {
                var pageNumber = currentTextPart.PageNumber;
                // Empty parts are dropped. A part with text is stored in the output list.
                if (currentTextPart != null && !string.IsNullOrEmpty(currentTextPart.Text))
                {
                    items.Add(currentTextPart);
                }
                // The new part starts at the current text position with zero width and a height
                // equal to the effective font size.
                mTextStartLocation = new PointF(GraphicsState.TextMatrix.OffsetX, GraphicsState.TextMatrix.OffsetY);
                currentTextPart = new FoundText(pageNumber);
                currentTextPart.Bounds = new RectangleF(mTextStartLocation.X, mTextStartLocation.Y, 0, GraphicsState.EffectiveFontSize);
                currentTextPart.FontSize = GraphicsState.EffectiveFontSize;
                // The new part becomes a block of the open marked block and the open text range,
                // so their text and bounds include it later.
                if (currentMarkedTextBlock != null)
                {
                    currentMarkedTextBlock.Blocks.Add(currentTextPart);
                }
                if (currentTextRange != null)
                {
                    currentTextRange.Blocks.Add(currentTextPart);
                }
            }

            private void SetNewTextOutPosition(Matrix newPosition)
            {
                // Position before the move, compared with the new one to decide whether the text
                // run continues.
                var vorher = GetLastTextOutLocation();
                GraphicsState.TextMatrix = newPosition;
                // A vertical jump of more than a tenth of the font size, or a horizontal one of
                // more than a twentieth, starts a new range. At font size 12 these limits are 1.2
                // and 0.6.
                if (Math.Abs(vorher.Y - newPosition.OffsetY) > GraphicsState.EffectiveFontSize / 10
                || (Math.Abs(vorher.X - newPosition.OffsetX) > GraphicsState.EffectiveFontSize / 20))
                {
                    // The width of the closing range is cut at the previous x position. Its height
                    // is at least its font size.
                    currentTextRange.Bounds = new RectangleF(currentTextRange.Bounds.X, currentTextRange.Bounds.Y,
                        vorher.X - currentTextRange.Bounds.X, Math.Max(currentTextRange.FontSize, currentTextRange.Bounds.Height));
                    mTextStartLocation = new PointF(newPosition.OffsetX, newPosition.OffsetY);
                    FinishCurrentTextRange();
                }

            }
            private PointF GetLastTextOutLocation()
            {
                return new PointF(GraphicsState.TextMatrix.OffsetX, GraphicsState.TextMatrix.OffsetY);
            }

            private void MoveToNewLine()
            {
                // The line break is added to the current part's text before the range is closed,
                // so the range text ends with it.
                currentTextPart.Text += "\n";
                FinishCurrentTextRange();
                // Moves the matrix by the leading, then rebuilds it with x set back to the stored
                // line start and the new y kept.
                GraphicsState.TextMatrix.Translate(0, GraphicsState.Leading);
                GraphicsState.TextMatrix = new Matrix(
                       GraphicsState.TextMatrix.Elements[0],
                       GraphicsState.TextMatrix.Elements[1],
                       GraphicsState.TextMatrix.Elements[2],
                       GraphicsState.TextMatrix.Elements[3],
                       GraphicsState.TextLineStartPosition.X,
                       GraphicsState.TextMatrix.OffsetY);
            }

            private void ShowText(PdfObject pdfObj)
            {
                // Records the first text position once. Negative x and y mean it has not been set
                // yet.
                if (mTextStartLocation.X < 0 && mTextStartLocation.Y < 0)
                {
                    mTextStartLocation = new PointF(GraphicsState.TextMatrix.OffsetX, GraphicsState.TextMatrix.OffsetY);
                }


                if (pdfObj is PdfArray)
                {
                    var array = (PdfArray)pdfObj;
                    foreach (var el in array.ArrayList)
                    {
                        if (el is PdfNumber)
                        {
                            // A number inside a text array shifts the cursor horizontally by the
                            // number / 1000, times the font size and horizontal scaling. Strings
                            // are decoded and appended to the current part.
                            var shiftX = -((PdfNumber)el).FloatValue / 1000f * GraphicsState.FontSize * GraphicsState.HorizontalScaling;
                            GraphicsState.TextMatrix.Translate(-shiftX, 0);
                        }
                        else if (el is PdfString)
                        {
                            var str = DecodeStringWithMoveCursor((PdfString)el);
                            currentTextPart.Text += str;
                        }
                    }
                }
                else if (pdfObj is PdfString)
                {
                    var str = DecodeStringWithMoveCursor((PdfString)pdfObj);
                    currentTextPart.Text += str;
                }


                // After showing text, the part's width reaches from its left edge to the new
                // cursor x, and its height grows to at least the effective font size.
                currentTextPart.FontSize = GraphicsState.EffectiveFontSize;
                currentTextPart.Bounds = new RectangleF(currentTextPart.Bounds.Location,
                    new SizeF(
                    GraphicsState.TextMatrix.OffsetX - currentTextPart.Bounds.Left,
                    Math.Max(currentTextPart.Bounds.Height, currentTextPart.FontSize)));
            }

            private void FinishCurrentTextRange()
            {
                // A range without blocks is not emitted.
                if (currentTextRange.Blocks.Count == 0) return;

                var pageNumber = currentTextRange.PageNumber;
                // Closing the current part adds it to the range's blocks. It also opens a fresh
                // part with zero width, which the IsEmpty check below leaves out of the union.
                FinishCurrentTextPart();

                currentTextRange.Text = "";
                // Range bounds start from the first block and are unioned with every non-empty
                // block. The range text is the concatenation of all block texts.
                currentTextRange.Bounds = currentTextRange.Blocks.First().Bounds;
                foreach (var block in currentTextRange.Blocks)
                {
                    currentTextRange.Text += block.Text;
                    if (!block.Bounds.IsEmpty)
                    {
                        currentTextRange.Bounds = RectangleF.Union(
                            currentTextRange.Bounds, block.Bounds);
                    }
                }
                items.Add(currentTextRange);
                // The next range starts with the fresh text part that was just opened.
                currentTextRange = new FoundTextRange(pageNumber);
                currentTextRange.Blocks.Add(currentTextPart);
            }
        }


        public interface IFoundTextFragment
        {
            /// <summary>
            /// 1-based page on which the fragment was found.
            /// </summary>
            int PageNumber { get; }
            string Text { get; }
            RectangleF Bounds { get; }
            float FontSize { get; }

            bool MatchText(string text, bool exactMatch);
        }


        [DebuggerDisplay("{Text} @ [{bounds}]")]
        public abstract class FoundTextFragmentBase : IFoundTextFragment
        {
            private string text;
            private RectangleF bounds;
            private float fontSize;
            private int pageNumber;

            protected FoundTextFragmentBase(int PageNumber)
            {
                this.PageNumber = PageNumber;
                this.text = "";
            }
            internal FoundTextFragmentBase(int PageNumber, string text, RectangleF bounds, float FontSize)
            {
                this.PageNumber = PageNumber;
                this.text = text;
                this.bounds = bounds;
                this.fontSize = FontSize;
            }
            public int PageNumber { get { return pageNumber; } internal set { pageNumber = value; } }

            /// <summary>
            /// Exact mode compares the whole text for equality. Otherwise an ordinal substring test
            /// is used, so "No" matches "Invoice No".
            /// </summary>
            public bool MatchText(string text, bool exactTextMatches)
            {
                return (exactTextMatches && Text == text) ||
                        (!exactTextMatches && Text.Contains(text));
            }

            public RectangleF Bounds { get { return bounds; } internal set { bounds = value; } }
            public string Text { get { return text; } internal set { text = value; } }
            public float FontSize { get { return fontSize; } internal set { fontSize = value; } }
        }
        public class FoundText : FoundTextFragmentBase
        {
            /// <summary>
            /// New fragments start with empty text, no bounds and a font size of 0 until the parser
            /// fills them.
            /// </summary>
            internal FoundText(int PageNumber) : base(PageNumber) { }
            internal FoundText(int PageNumber, string text, RectangleF bounds, float fontSize) : base(PageNumber, text, bounds, fontSize) { }
        }
        public class FoundTextBlockBase : FoundTextFragmentBase
        {
            internal FoundTextBlockBase(int PageNumber) : base(PageNumber) { }
            /// <summary>
            /// Component text parts in page order, whose text and bounds the parser combines into
            /// this block.
            /// </summary>
            public List<FoundText> Blocks = new List<FoundText>();
        }
        public class FoundTextRange : FoundTextBlockBase
        {
            internal FoundTextRange(int PageNumber) : base(PageNumber) { }
        }
        public class FoundMarkedTextBlock : FoundTextBlockBase
        {
            public FoundMarkedTextBlock(int PageNumber) : base(PageNumber) { }
        }

        public enum TextAlignment
        {
            /// <summary>
            /// Flag-like values for horizontal text placement.
            /// </summary>
            Left = 0x00,
            Right = 0x01,
            Center = 0x02
        }

        public static byte[] GetContentBytesFromPageContents(PdfObject pageContents)
        {
            // Indirect references are resolved first, so the content can be handled as an array or
            // a stream.
            if (pageContents.Type == PdfObject.INDIRECT)
                pageContents = PdfReader.GetPdfObject((PdfIndirectReference)pageContents);

            // An array of content streams is concatenated recursively in order.
            if (pageContents.Type == PdfObject.ARRAY)
            {
                PdfArray array = (PdfArray)pageContents;
                MemoryStream stream = new MemoryStream();
                foreach (PdfObject element in array.ArrayList)
                {
                    byte[] elementBytes = GetContentBytesFromPageContents(element);

                    stream.Write(elementBytes, 0, elementBytes.Length);

                    // A space byte separates the streams, so an operator at the end of one stream
                    // does not merge with the start of the next.
                    stream.WriteByte(32);
                }
                return stream.ToArray();
            }
            else if (pageContents.Type == PdfObject.STREAM)
            {
                // Returns the stream bytes as iTextSharp reads them from the PRStream, which is
                // what the parser processes.
                var obj = PdfReader.GetPdfObject(pageContents);
                return PdfReader.GetStreamBytes((PrStream)obj);

            }
            // Any other content type, such as a dictionary or name, is rejected with an exception
            // that names its type.
            throw new InvalidOperationException("GetContentBytesFromContentObject: Unable to handle type " + pageContents.GetType());
        }

    }
}
