/*
 * Builds PDF output with iTextSharp. NewPdf ties a Document to a PdfWriter over a stream and hands
 * out WritablePdfPage wrappers that draw on the writer's direct content. A WritablePdfPage can
 * also wrap one page of a PdfStamper, above or below that page's existing content.
 * ReadonlyImportablePdfPage exposes a PdfReader page, as raw content bytes or as an imported
 * template, for copying onto a writable page. The MMToPdf helpers turn millimetre coordinates with
 * a top-left origin into page units with a bottom-left origin.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using iTextSharp.text;
using iTextSharp.text.pdf;
using mimevel.common.Exceptions;
using Rectangle = iTextSharp.text.Rectangle;
using Color = System.Drawing.Color;

namespace garveLin.Net.Tools {

	/// <summary>
	/// Dispose calls Close, so a using block finishes the document.
	/// </summary>
	public class NewPdf : IDisposable {
		Stream resultStream;
		PdfWriter writer;
		Document pdfDocument;

		/// <summary>
		/// FileMode.Create creates the file or overwrites an existing one; only the stream is
		/// stored.
		/// </summary>
		public NewPdf(String resultPartFileName, RectangleF pageSize) {
			this.resultStream = new FileStream(resultPartFileName, FileMode.Create);
		}

		/// <summary>
		/// The page size is taken in PDF units as a rectangle from (0,0). The document is opened at
		/// once so pages can be drawn on straight away.
		/// </summary>
		public NewPdf(Stream resultStream, RectangleF pageSize) {
			new Pdf((byte[])null);
			this.pdfDocument = new Document(new Rectangle(0, 0, pageSize.Width, pageSize.Height));
			writer = PdfWriter.GetInstance(pdfDocument, resultStream);
			pdfDocument.Open();
		}

		/// <summary>
		/// Draws onto the page the document currently has open; no new page is started.
		/// </summary>
		public WritablePdfPage AddPage(int pageNo) {
			var ret = new WritablePdfPage(writer, true);
			return ret;
		}

		/// <summary>
		/// The rectangle is passed as Left, Top, Right, Bottom, so RectangleF(0, 0, 595, 842)
		/// becomes Rectangle(0, 0, 595, 842).
		/// </summary>
		public WritablePdfPage AddPage(int pageNo, RectangleF pageSize) {
			pdfDocument.NewPage();
			writer.SetPageSize(new Rectangle(pageSize.Left, pageSize.Top, pageSize.Right, pageSize.Bottom));
			var ret = new WritablePdfPage(writer, true);
			return ret;
		}

		/// <summary>
		/// The writer is flushed before the document is closed. The null checks make a second
		/// Close, or Dispose after Close, do nothing.
		/// </summary>
		public void Close() {
			if (writer != null) {
				writer.Flush();
			}
			this.writer = null;
			if (pdfDocument != null) {
				pdfDocument.Close();
			}
			pdfDocument = null;
			pdfDocument = null;
			this.resultStream = null;
		}

		public void Dispose() {
			Close();
		}
	}

	/// <summary>
	/// Pairs a reader with one page number, which iText counts from 1.
	/// </summary>
	public class ReadonlyImportablePdfPage {
		private PdfReader reader;
		private int pageNo;

		public ReadonlyImportablePdfPage(PdfReader reader, int pageNo) {
			this.reader = reader;
			this.pageNo = pageNo;
		}

		/// <summary>
		/// Returns only the page's raw content stream bytes; SetUnderContent relies on these.
		/// </summary>
		public byte[] GetPageBytes() {
			return reader.GetPageContent(pageNo);
		}

		/// <summary>
		/// The template belongs to the given writer, so it is placed with that writer's content.
		/// </summary>
		internal PdfImportedPage GetAsImportedPage(PdfWriter writer) {
			return writer.GetImportedPage(reader, pageNo);
		}
	}

	/// <summary>
	/// Every drawing call goes to the content layer chosen by a constructor.
	/// </summary>
	public class WritablePdfPage {
		private PdfReader reader;
		private PdfWriter writer;
		private PdfContentByte pageDirectContent;
		private int pageNo;

		/// <summary>
		/// Passing true throws NotSupportedException.
		/// </summary>
		public byte[] GetPageBytes(bool withOverContent) {
			if (!withOverContent) {
				return reader.GetPageContent(pageNo);
			} else
				throw new NotSupportedException();
		}

		/// <summary>
		/// overContent draws above the page's existing content; false draws beneath it.
		/// </summary>
		internal WritablePdfPage(PdfStamper stamper, int pageNo, bool overContent = true) {
			this.reader = stamper.Reader;
			this.writer = stamper.Writer;
			this.pageNo = pageNo;
			if (overContent)
				this.pageDirectContent = stamper.GetOverContent(pageNo);
			else
				this.pageDirectContent = stamper.GetUnderContent(pageNo);
		}

		/// <summary>
		/// Size and GetPageBytes read from reader, which this constructor leaves null.
		/// </summary>
		internal WritablePdfPage(PdfWriter pdfWriter, bool overContent = true) {
			this.reader = null;
			this.pageNo = -1;
			if (overContent)
				this.pageDirectContent = pdfWriter.DirectContent;
			else
				this.pageDirectContent = pdfWriter.DirectContentUnder;
		}

		public SizeF Size {
			get {
				return new SizeF(reader.GetPageSize(this.pageNo).Width, reader.GetPageSize(this.pageNo).Height);
			}
		}

		/// <summary>
		/// Uses the size of the document the content belongs to, with its Top as the Y value.
		/// </summary>
		public RectangleF FullPageRectangle {
			get {
				Rectangle pageSize = this.pageDirectContent.PdfDocument.PageSize;
				return new RectangleF(pageSize.Left, pageSize.Top, pageSize.Width, pageSize.Height);
			}
		}

		/// <summary>
		/// Y is flipped against the page height. If Pdf.MMtoPdf(point.Y) gives 100 on a page 842
		/// high, the resulting Y is 742.
		/// </summary>
		public PointF MMToPdf(PointF point) {
			return new PointF(Pdf.MMtoPdf(point.X), Size.Height - Pdf.MMtoPdf(point.Y));
		}

		public SizeF MMToPdf(SizeF point) {
			return new SizeF(Pdf.MMtoPdf(point.Width), Pdf.MMtoPdf(point.Height));
		}

		public PointF MMToPdfOriginBottomLeft(PointF point) {
			return new PointF(Pdf.MMtoPdf(point.X), Pdf.MMtoPdf(point.Y));
		}

		/// <summary>
		/// Y becomes the flipped top edge and the height is negated, so the rectangle reaches down
		/// from it.
		/// </summary>
		public RectangleF MMToPdf(RectangleF rect) {
			return new RectangleF(Pdf.MMtoPdf(rect.X), Size.Height - Pdf.MMtoPdf(rect.Y), Pdf.MMtoPdf(rect.Width), -Pdf.MMtoPdf(rect.Height));
		}

		/// <summary>
		/// With color set, a 32bpp ARGB or premultiplied ARGB bitmap is alpha blended and any other
		/// format is fully colored; otherwise it is gray. ScaleToFit keeps the aspect ratio inside
		/// the box, and (x, y) is the lower-left corner.
		/// </summary>
		public void DrawImage(Bitmap image, double x, double y, double width, double height, bool color) {
			Pdf.PdfImageColorMode imageColorMode;
			if (color) {
				if (image.PixelFormat == System.Drawing.Imaging.PixelFormat.Format32bppArgb || image.PixelFormat == System.Drawing.Imaging.PixelFormat.Format32bppPArgb) {
					imageColorMode = Pdf.PdfImageColorMode.AlphaBlended;
				} else {
					imageColorMode = Pdf.PdfImageColorMode.FullyColored;
				}
			} else {
				imageColorMode = Pdf.PdfImageColorMode.Gray;
			}
			var pdfImage = Pdf.CreatePdfImage(image, imageColorMode);
			pdfImage.SetAbsolutePosition((float)x, (float)y);
			pdfImage.ScaleToFit((float)width, (float)height);
			pageDirectContent.AddImage(pdfImage);
		}

		public void DrawImage(Bitmap image, double x, double y, double width, double height) {
			DrawImage(image, x, y, width, height, false);
		}

		/// <summary>
		/// Sets the stroke color only; fills use SetFillColor.
		/// </summary>
		public void SetColor(Color clr) {
			pageDirectContent.SetRgbColorStroke(clr.R, clr.G, clr.B);
		}

		public void SetStrokeStyle(double width) {
			pageDirectContent.SetLineWidth((float)width);
		}

		public void SetFillColor(Color clr) {
			pageDirectContent.SetRgbColorFill(clr.R, clr.G, clr.B);
		}

		/// <summary>
		/// A new graphics state is applied on each call, and it stays in effect for later fills.
		/// </summary>
		public void SetFillOpacity(float opacity) {
			PdfGState blendMode = new PdfGState();
			blendMode.FillOpacity = opacity;
			pageDirectContent.SetGState(blendMode);
		}

		public void DrawText(string text, double x, double y, string font, double fontSize) {
			DrawText(text, x, y, font, fontSize, Pdf.TextAlignment.Left);
		}

		/// <summary>
		/// The font file is loaded with CP1252 encoding and not embedded. For other alignments the
		/// kerned width moves x: a width of 40 at x 100 gives 80 when centered and 60 when
		/// right-aligned.
		/// </summary>
		public void DrawText(string text, double x, double y, string font, double fontSize, Pdf.TextAlignment textAlignment) {
			pageDirectContent.BeginText();
			font = Pdf.GetTTFFontFileFromName(font);
			BaseFont baseFont = BaseFont.CreateFont(font, BaseFont.CP1252, false);
			pageDirectContent.SetFontAndSize(baseFont, (float)fontSize);
			if (textAlignment != Pdf.TextAlignment.Left) {
				float textwidth = pageDirectContent.GetEffectiveStringWidth(text, true);
				if (textAlignment == Pdf.TextAlignment.Center) {
					x -= textwidth / 2.0f;
				} else {
					x -= textwidth;
				}
			}
			pageDirectContent.MoveText((float)x, (float)y);
			pageDirectContent.ShowText(text);
			pageDirectContent.EndText();
		}

		/// <summary>
		/// ShowTextAlignedKerned places the text by x, y and the angle itself. Left alignment keeps
		/// align at 0.
		/// </summary>
		public void DrawRotatedText(string text, double x, double y, double angle, string font, double fontSize, Pdf.TextAlignment textAlignment) {
			pageDirectContent.BeginText();
			pageDirectContent.MoveText((float)x, (float)y);
			font = Pdf.GetTTFFontFileFromName(font);
			BaseFont baseFont = BaseFont.CreateFont(font, BaseFont.CP1252, false);
			pageDirectContent.SetFontAndSize(baseFont, (float)fontSize);
			int align = 0;
			if (textAlignment == Pdf.TextAlignment.Center) {
				align = PdfContentByte.ALIGN_CENTER;
			} else if (textAlignment == Pdf.TextAlignment.Right) {
				align = PdfContentByte.ALIGN_RIGHT;
			}
			pageDirectContent.ShowTextAlignedKerned(align, text, (float)x, (float)y, (float)angle);
			pageDirectContent.EndText();
		}

		/// <summary>
		/// Each line is stroked at once with the current stroke color and width.
		/// </summary>
		public void DrawLine(double x1, double y1, double x2, double y2) {
			pageDirectContent.MoveTo((float)x1, (float)y1);
			pageDirectContent.LineTo((float)x2, (float)y2);
			pageDirectContent.Stroke();
		}

		/// <summary>
		/// Starts a path; follow with MoveTo, LineTo, DrawBezierCurve or DrawArc, then finish with
		/// EndCurve.
		/// </summary>
		public void BeginCurve(double x, double y) {
			pageDirectContent.MoveTo((float)x, (float)y);
			pageDirectContent.NewPath();
		}

		public void MoveTo(double x, double y) {
			pageDirectContent.MoveTo((float)x, (float)y);
		}

		/// <summary>
		/// Strokes at once from the current point to (x2, y2).
		/// </summary>
		public void LineTo(double x1, double y1, double x2, double y2) {
			pageDirectContent.LineTo((float)x2, (float)y2);
			pageDirectContent.Stroke();
		}

		/// <summary>
		/// (x1, y1) is a corner in page units; a negative height from MMToPdf(RectangleF) extends
		/// the rectangle downward.
		/// </summary>
		public void DrawRect(double x1, double y1, double width, double height) {
			pageDirectContent.Rectangle((float)x1, (float)y1, (float)width, (float)height);
			pageDirectContent.Stroke();
		}

		public void DrawRect(RectangleF rc) {
			pageDirectContent.Rectangle((float)rc.Left, (float)rc.Top, (float)rc.Width, (float)rc.Height);
			pageDirectContent.Stroke();
		}

		/// <summary>
		/// Uses the current fill color and opacity.
		/// </summary>
		public void FillRect(RectangleF rc) {
			pageDirectContent.Rectangle((float)rc.Left, (float)rc.Top, (float)rc.Width, (float)rc.Height);
			pageDirectContent.Fill();
		}


		/// <summary>
		/// Two control points, then the end point, are appended to the current path.
		/// </summary>
		public void DrawBezierCurve(double x1, double y1, double x2, double y2, double x3, double y3) {
			pageDirectContent.CurveTo((float)x1, (float)y1, (float)x2, (float)y2, (float)x3, (float)y3);
		}

		/// <summary>
		/// The arc is fitted in the box with corners (x1, y1) and (x2, y2); the angles are in
		/// degrees.
		/// </summary>
		public void DrawArc(double x1, double y1, double x2, double y2, double startAngle, double Angle) {
			pageDirectContent.Arc((float)x1, (float)y1, (float)x2, (float)y2, (float)startAngle, (float)Angle);
		}

		/// <summary>
		/// If both flags are false nothing is emitted and the path stays open.
		/// </summary>
		public void EndCurve(bool stroke, bool fill) {
			if (stroke && fill) {
				pageDirectContent.ClosePathFillStroke();
			} else if (stroke) {
				pageDirectContent.ClosePathStroke();
			} else if (fill) {
				pageDirectContent.ClosePathFillStroke();
			}
		}

		/// <summary>
		/// The buffer's Position is set to 0 before the raw page bytes are appended. A null result
		/// raises MimevelException.
		/// </summary>
		public void SetUnderContent(ReadonlyImportablePdfPage oImportablePage) {
			var bytesImported = oImportablePage.GetPageBytes();
			if (bytesImported == null) {
				throw new MimevelException("ReadonlyImportablePdfPage PageBytes was null");
			}
			pageDirectContent.InternalBuffer.Position = 0;
			pageDirectContent.InternalBuffer.Append(bytesImported);
		}

		/// <summary>
		/// Places the imported page at the origin, unscaled, inside an optional content layer named
		/// layerName. It uses writer, which only the stamper constructor sets.
		/// </summary>
		public void AddImportedPageAsLayer(ReadonlyImportablePdfPage oImportablePage, string layerName) {
			PdfLayer oLayer = new PdfLayer(layerName, writer);
			pageDirectContent.BeginLayer(oLayer);
			pageDirectContent.AddTemplate(oImportablePage.GetAsImportedPage(writer), 0, 0);
			pageDirectContent.EndLayer();
		}

	}
}
