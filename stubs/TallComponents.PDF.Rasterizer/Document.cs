// Stand-in for TallComponents.PDF.Rasterizer (not served): a PDF whose pages Docnet.Core renders.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using Docnet.Core;
using Docnet.Core.Models;
using SkiaSharp;

namespace TallComponents.PDF.Rasterizer
{
    public class Document
    {
        internal readonly byte[] Bytes;

        public Document(Stream stream)
        {
            var copy = new MemoryStream();
            stream.CopyTo(copy);
            Bytes = copy.ToArray();
            var pages = new List<Page>();
            using (var reader = DocLib.Instance.GetDocReader(Bytes, new PageDimensions(1.0)))
                for (var i = 0; i < reader.GetPageCount(); i++)
                    using (var page = reader.GetPageReader(i))
                        pages.Add(new Page(this, i, page.GetPageWidth(), page.GetPageHeight()));
            Pages = new PageCollection(pages);
        }

        public PageCollection Pages { get; }

        /// <summary>The title and other entries of the document's information dictionary.</summary>
        public DocumentInfo DocumentInfo => new DocumentInfo(System.Text.RegularExpressions.Regex.Match(System.Text.Encoding.GetEncoding(1252).GetString(Bytes), @"/Title\s*\(((?:\\.|[^\\)])*)\)").Groups[1].Value);
    }

    public class DocumentInfo
    {
        /// <summary>
        /// In this stub the title is the first /Title literal string found in the file's raw bytes,
        /// read as code page 1252. Its backslash escapes are left in, and the title is an empty
        /// string when nothing matches, as with a hex-string title or one inside a compressed
        /// object stream. A PDF library instead reads the information dictionary through the
        /// document's structure and decodes the string.
        /// </summary>
        internal DocumentInfo(string title) { Title = title; }
        public string Title { get; }
    }

    /// <summary>The document's pages, counted from 0.</summary>
    public class PageCollection : IEnumerable<Page>
    {
        private readonly List<Page> pages;
        internal PageCollection(List<Page> pages) { this.pages = pages; }
        public int Count => pages.Count;
        public Page this[int index] => pages[index];
        public IEnumerator<Page> GetEnumerator() => pages.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A page box in points.</summary>
    public class Rectangle
    {
        public Rectangle(float width, float height) { Width = width; Height = height; }
        /// <summary>
        /// Left and Bottom are fixed at 0 here, whereas a PDF media box can start at another corner
        /// and a PDF library reports the box's actual origin.
        /// </summary>
        public float Left => 0;
        public float Bottom => 0;
        public float Width { get; }
        public float Height { get; }
    }

    public class Page
    {
        private readonly Document document;
        private readonly int index;

        internal Page(Document document, int index, float width, float height)
        {
            this.document = document;
            this.index = index;
            Width = width;
            Height = height;
        }

        /// <summary>Page size in points (1/72 inch).</summary>
        public float Width { get; }
        public float Height { get; }
        /// <summary>The page's media box; the stand-in knows no separate trim or art box.</summary>
        public Rectangle MediaBox => new Rectangle(Width, Height);
        public Rectangle TrimBox => null;
        public Rectangle ArtBox => null;

        public void Draw(Graphics graphics, Configuration.RenderSettings settings) => Draw(graphics);

        /// <summary>Renders the page into the bitmap at the matrix' scale.</summary>
        public void Draw(SKBitmap bitmap, SKMatrix matrix, Configuration.RenderSettings settings, object summary)
        {
            using (var reader = DocLib.Instance.GetDocReader(document.Bytes, new PageDimensions((double)Math.Max(matrix.ScaleX, 0.01f))))
            using (var page = reader.GetPageReader(index))
            {
                int width = Math.Min(page.GetPageWidth(), bitmap.Width), height = Math.Min(page.GetPageHeight(), bitmap.Height);
                var pixels = page.GetImage();
                bitmap.Erase(SKColors.White);
                using (var image = new SKBitmap(new SKImageInfo(page.GetPageWidth(), page.GetPageHeight(), SKColorType.Bgra8888, SKAlphaType.Unpremul)))
                {
                    Marshal.Copy(pixels, 0, image.GetPixels(), pixels.Length);
                    using (var canvas = new SKCanvas(bitmap)) canvas.DrawBitmap(image, 0, 0);
                }
            }
        }

        /// <summary>
        /// Draws the page at (0, 0) in points, rendered at the scale of the graphics' transform.
        /// </summary>
        public void Draw(Graphics graphics)
        {
            var scale = Math.Max(graphics.Transform.Elements[0], 0.01f);
            using (var reader = DocLib.Instance.GetDocReader(document.Bytes, new PageDimensions((double)scale)))
            using (var page = reader.GetPageReader(index))
            {
                int width = page.GetPageWidth(), height = page.GetPageHeight();
                var pixels = page.GetImage();
                using (var image = new Bitmap(width, height, PixelFormat.Format32bppArgb))
                {
                    var data = image.LockBits(new System.Drawing.Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb);
                    for (var y = 0; y < height; y++)
                        Marshal.Copy(pixels, y * width * 4, data.Scan0 + y * data.Stride, width * 4);
                    image.UnlockBits(data);
                    var state = graphics.Save();
                    graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
                    graphics.DrawImage(image, new RectangleF(0, 0, Width, Height));
                    graphics.Restore(state);
                }
            }
        }
    }
}

namespace TallComponents.PDF.Rasterizer.Configuration
{
    public enum ImageStripMode { None = 0, StripAll = 1 }
    public enum RenderPurpose { Viewing = 0, Printing = 1 }
    public enum ColorTransformationMode { Automatic = 0, None = 1 }

    /// <summary>Render settings; the stand-in renders every page the same way whatever they say.</summary>
    public class RenderSettings
    {
        public ImageSettings ImageSettings { get; } = new ImageSettings();
        public ActionSettings ActionSettings { get; } = new ActionSettings();
        public AnnotationSettings AnnotationSettings { get; } = new AnnotationSettings();
        public ColorSettings ColorSettings { get; } = new ColorSettings();
        public RenderPurpose RenderPurpose { get; set; }
    }
    public class ImageSettings { public ImageStripMode ImageStripMode { get; set; } }
    public class ActionSettings { public bool ExecutePageOpenAction { get; set; } = true; }
    public class AnnotationSettings { public void RenderNone() { } }
    public class ColorSettings { public ColorTransformationMode TransformationMode { get; set; } }
}
