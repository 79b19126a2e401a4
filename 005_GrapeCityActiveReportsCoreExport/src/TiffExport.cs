/*
 * Renders report pages into bitmaps and writes them as the frames of one multi-page TIFF. Each
 * public Export overload picks one of two paths. The WIC path (ExportWic) runs on Windows when WIC
 * reports support and the host is not detected as Azure. Otherwise the GcBitmap path (Export)
 * runs. Both paths pass one resources dictionary to every page's canvas renderer and dispose its
 * entries in a finally block after all pages are written. For each page they create a bitmap at
 * the chosen DPI, render without antialiasing, give each distinct SVG payload a stable key,
 * convert to black-and-white or grayscale for CCITT schemes, and append the frame.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Runtime.CompilerServices;
using GrapeCity.ActiveReports.Core.Document.Drawing.Gc;
using GrapeCity.ActiveReports.Core.Export.Tiff.Section.Platform;
using GrapeCity.Documents.Drawing;
using GrapeCity.Documents.Imaging;
using GrapeCity.Documents.Imaging.Windows;
using GrapeCity.ActiveReports.Document.Section;
using Page = GrapeCity.ActiveReports.Core.Document.Page;
using WicTiffCompression = GrapeCity.Documents.Imaging.Windows.WicTiffCompression;

namespace GrapeCity.ActiveReports.Core.Export.Tiff.Section
{
    /// <summary>
    /// Provides the functionality to export a document to a tiff format.
    /// </summary>
    public sealed class TiffExport
    {
        /// <summary>
        /// Applied to each GcBitmap and GcWicBitmap, and to the WIC writer, before they are used.
        /// </summary>
        internal const string LicenseKey = "<license-key>";
        
        /// <summary>
        /// Set from ExportSettings in the constructor and passed to every renderer; it keeps its
        /// default value when the obsolete parameterless constructor is used.
        /// </summary>
        private readonly LineBreakingAlgorithm _lineBreaking;
        
        /// <summary>
        /// Initializes a new instance of <see cref="TiffExport"/> type.
        /// </summary>
        [Obsolete("Please don't forget to specify word breaking")]
        public TiffExport()
        { }

        /// <summary>
        /// Initializes a new instance of <see cref="TiffExport"/> type.
        /// </summary>
        /// <param name="fonts">The instance of <see cref="IDocumentFontsFactory"/> used by export.</param>
        /// <param name="settings">The instance of <see cref="TiffExport.ExportSettings"/> used by export.</param>
        public TiffExport(IDocumentFontsFactory fonts, ExportSettings settings)
        {
            Fonts = fonts;
            _lineBreaking = settings.LineBreaking;
        }

        /// <summary>
        /// Represents the object that provides control over fonts load and unload scenarios.
        /// </summary>
        public IDocumentFontsFactory Fonts { get; set; }

        /// <summary>
        /// Exports document pages to the specified stream in TIFF format.
        /// </summary>
        /// <param name="pages">The pages to export.</param>
        /// <param name="stream">The stream to receive the result.</param>
        /// <param name="settings">The TIFF export settings.</param>
        public void Export(IEnumerable<Page> pages, Stream stream, TiffSettings settings = null)
        {
            // Holds disposable resources that the renderer stores under int keys; the same
            // dictionary is handed to each page's renderer, so its entries can only be released
            // after the last page.
            var resources = new Dictionary<int, IDisposable>();
            try
            {
                // A null settings argument falls back to a new TiffSettings, which means CCITT3
                // compression at 200 × 196 dpi.
                if (WicSupport.IsSupported && !HostEnvironment.IsAzure)
                    ExportWic(pages, resources, stream, settings ?? new TiffSettings(), Fonts, _lineBreaking);
                else
                    Export(pages, resources, stream, settings ?? new TiffSettings(), Fonts, _lineBreaking);
            }
            finally
            {
                // This loop runs even when rendering throws, so stored resources are disposed in
                // every case.
                foreach (IDisposable res in resources.Values)
                {
                    res.Dispose();
                }
            }
        }

        /// <summary>
        /// Exports document pages to the specified path in TIFF format.
        /// </summary>
        /// <param name="pages">The pages to export.</param>
        /// <param name="path">The file path to save the result.</param>
        /// <param name="settings">The TIFF export settings.</param>
        public void Export(IEnumerable<Page> pages, string path, TiffSettings settings = null)
        {
            var resources = new Dictionary<int, IDisposable>();
            // FileMode.Create truncates any existing file. The file stream is closed when the try
            // block ends, before the finally block disposes the resources.
            try
            {
                using FileStream stream = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read);
                if (WicSupport.IsSupported && !HostEnvironment.IsAzure)
                    ExportWic(pages, resources, stream, settings ?? new TiffSettings(), Fonts, _lineBreaking);
                else
                    Export(pages, resources, stream, settings ?? new TiffSettings(), Fonts, _lineBreaking);
            }
            finally
            {
                foreach (IDisposable res in resources.Values)
                {
                    res.Dispose();
                }
            }
        }
        
        /// <summary>
        /// Cross-platform path. Frames are written in the order the pages are enumerated, one frame
        /// per page, to a GcTiffWriter.
        /// </summary>
        private static void Export(IEnumerable<Page> pages, IDictionary<int, IDisposable> resources, Stream stream, TiffSettings settings, 
            IDocumentFontsFactory fonts, LineBreakingAlgorithm lineBreaking)
        {
            GcTiffWriter w = new GcTiffWriter(stream, false, false);
            // Compression is set once, as the default for every frame; ConvertCompression throws
            // for an undefined scheme before any page is rendered.
            w.DefaultFrameSettings = new TiffFrameSettings { Compression = ConvertCompression(settings.CompressionScheme)};
            // Non-positive DPI values fall back to 200 × 196, the same values TiffSettings sets by
            // default.
            int dpiX = settings.DpiX <= 0 ? 200 : settings.DpiX;
            int dpiY = settings.DpiY <= 0 ? 196 : settings.DpiY;
            // Lives for the whole export, so identical SVG data on different pages receives the
            // same InnerKey.
            var svgData = new Dictionary<string, int>();

            foreach (Page page in pages)
            {
                // Each page gets its own bitmap, which is disposed at the end of the iteration
                // after its frame has been appended.
                using var bitmap = CreateBitmap(page, dpiX, dpiY);
                bitmap.ApplyLicenseKey(LicenseKey);
                using (var graphics = bitmap.CreateGraphics(Color.White))
                {
                    // Turns antialiasing off, so edges are drawn without blended intermediate
                    // colors before any later reduction to one bit per pixel.
                    graphics.Renderer.Aliased = true;
                    var r = new GcCanvasItemRenderer(graphics, fonts, new GcCanvasItemRenderer.RendererSettings {Resources = resources, LineBreaking = lineBreaking})
                    {
                        BeforeItemStart = (item, state) =>
                        {
                            if (item is SVG svg)
                            {
                                if (!svgData.TryGetValue(svg.SvgData, out int key))
                                {
                                    // A new SVG payload gets a key counting down from
                                    // int.MaxValue: the first distinct payload gets int.MaxValue,
                                    // the second int.MaxValue − 1. A repeated payload reuses its
                                    // stored key.
                                    key = svgData[svg.SvgData] = int.MaxValue - svgData.Count;
                                }
                                svg.InnerKey = key;
                            }
                            return false;
                        },
                    };
                    // The graphics object is disposed when this block ends, before the bitmap is
                    // converted or appended.
                    page.Render(r);
                }
                // CCITT fax compression encodes only bilevel images, so for these two schemes the
                // rendered color bitmap is first reduced to one bit per pixel.
                if (settings.CompressionScheme == CompressionScheme.Ccitt3 ||
                    settings.CompressionScheme == CompressionScheme.Ccitt4)
                {
                    // Dither selects Stucki error-diffusion dithering; otherwise no dithering is
                    // applied during the reduction.
                    bitmap.ShrinkARGBFormat(1,
                        settings.Dither ? DitheringMethod.Stucki : DitheringMethod.None);
                    // After shrinking, the blue channel is used as the source of the bits for the
                    // bilevel frame.
                    BilevelBitmap bilevelBitmap =
                        bitmap.ToBilevelBitmap(ColorChannel.Blue, false, false);
                    w.AppendFrame(bilevelBitmap, null);
                }
                else
                {
                    // The other schemes append the full-color bitmap as rendered.
                    AppendBitmapAsFrame(w, bitmap);
                }
            }
        }

        /// <summary>
        /// An OutOfMemoryException while writing an uncompressed frame becomes a
        /// TiffExportException with the BigTiff code, keeping the original as the inner exception.
        /// </summary>
        private static void AppendBitmapAsFrame(GcTiffWriter writer, GcBitmap bitmap)
        {
            try
            {
                writer.AppendFrame(bitmap, null);
            }
            catch (OutOfMemoryException ex)
            {
                if (writer.DefaultFrameSettings.Compression == TiffCompression.None)
                {
                    throw new TiffExportException(Resources.BigTiffExceptionMessage, ex, TiffExportException.ErrorCodes.BigTiffExceptionMessage);
                }
                // Failures with any compression other than None are rethrown unchanged, with their
                // stack trace intact.
                throw;
            }
        }

        /// <summary>
        /// Pixel size is the page size times the DPI, truncated by the int cast. For example, a
        /// width of 8.5 at 200 dpi gives 1700 pixels, and a height of 11 at 196 dpi gives 2156.
        /// </summary>
        private static GcBitmap CreateBitmap(Page page, int dpiX, int dpiY)
        {
            try
            {
                return new GcBitmap((int)(page.Size.Width * dpiX), (int)(page.Size.Height * dpiY), false, dpiX, dpiY, false);
            }
            catch (Exception e)
            {
                // Any construction failure is reported with the CreateBitmap error code, and the
                // original exception is kept as the inner exception.
                throw new TiffExportException(Resources.CreateBitmapExceptionMessage, e, TiffExportException.ErrorCodes.CreateBitmapExceptionMessage);
            }
        }

        /// <summary>
        /// Maps the public scheme to the compression value used by GcTiffWriter. Rle maps to
        /// PackBits, the run-length scheme defined by TIFF.
        /// </summary>
        private static TiffCompression ConvertCompression(CompressionScheme compression)
        {
            switch (compression)
            {
                case CompressionScheme.None:
                    return TiffCompression.None;
                case CompressionScheme.Ccitt3:
                    return TiffCompression.Ccitt3;
                case CompressionScheme.Rle:
                    return TiffCompression.PackBits;
                case CompressionScheme.Lzw:
                    return TiffCompression.Lzw;
                case CompressionScheme.Ccitt4:
                    return TiffCompression.Ccitt4;
                // An enum value outside the five defined schemes throws
                // ArgumentOutOfRangeException.
                default:
                    throw new ArgumentOutOfRangeException(nameof(compression), compression, null);
            }
        }

        /// <summary>
        /// Represents export settings to use with <see cref="TiffExport"/>.
        /// </summary>
        public struct ExportSettings
        {
#pragma warning disable 618
            /// <summary>
            /// The algorithm to use for word breaking.
            /// </summary>
            public LineBreakingAlgorithm LineBreaking;
#pragma warning restore 618
        }

        /// <summary>
        /// Windows WIC/Direct2D path with the same per-page flow as Export. Because it is not
        /// inlined, the WIC types are resolved only when this method is actually called. The
        /// compression method is set on the writer rather than as frame defaults.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void ExportWic(IEnumerable<Page> pages, IDictionary<int, IDisposable> resources, Stream stream, TiffSettings settings, 
            IDocumentFontsFactory fonts, LineBreakingAlgorithm lineBreaking)
        {
            var w = new GcWicTiffWriter(stream, false);
            w.ApplyLicenseKey(LicenseKey);
            w.CompressionLevel = 1;
            // ConvertCompressionWic returns a plain int, which is cast directly to
            // WicTiffCompression.
            w.CompressionMethod = (WicTiffCompression)ConvertCompressionWic(settings.CompressionScheme);
            int dpiX = settings.DpiX <= 0 ? 200 : settings.DpiX;
            int dpiY = settings.DpiY <= 0 ? 196 : settings.DpiY;
            var svgData = new Dictionary<string, int>();

            foreach (Page page in pages)
            {
                // The as cast succeeds because CreateWicBitmap always constructs a GcWicBitmap.
                // The bitmap is disposed at the end of each page.
                using var bitmap = CreateWicBitmap(page, dpiX, dpiY) as GcWicBitmap;
                bitmap.ApplyLicenseKey(LicenseKey);
                using (var graphics = bitmap.CreateGraphics(Color.White))
                {
                    // Direct2D aliased mode matches the Aliased renderer flag set in the GcBitmap
                    // path.
                    graphics.RenderTarget.SetAntialiasMode(GrapeCity.Documents.DX.Direct2D.AntialiasMode.Aliased);
                    var r = new GcCanvasItemRenderer(graphics, fonts, new GcCanvasItemRenderer.RendererSettings {Resources = resources, LineBreaking = lineBreaking})
                    {
                        BeforeItemStart = (item, state) =>
                        {
                            if (item is SVG svg)
                            {
                                if (!svgData.TryGetValue(svg.SvgData, out int key))
                                {
                                    // Same count-down key scheme as in Export; the dictionary is
                                    // local to one ExportWic call.
                                    key = svgData[svg.SvgData] = int.MaxValue - svgData.Count;
                                }
                                svg.InnerKey = key;
                            }
                            return false;
                        }
                    };
                    page.Render(r);
                }
                if (settings.CompressionScheme == CompressionScheme.Ccitt3 ||
                    settings.CompressionScheme == CompressionScheme.Ccitt4)
                {
                    // With Dither, the page becomes black-and-white through 4×4 ordered dithering.
                    // Without it, the page becomes 32-bit float grayscale, undithered.
                    GrapeCity.Documents.Imaging.Windows.FormatConverter	converter = settings.Dither ? 
                        new FormatConverter(WicPixelFormat.FormatBlackWhite) {DitherType = WicDitherType.Ordered4x4} :
                        new FormatConverter(WicPixelFormat.Format32bppGrayFloat) {DitherType = WicDitherType.None};
                    // In this case the converted image is appended instead of the rendered bitmap,
                    // and it is disposed at the end of the iteration.
                    using var grayBitmap =
                        bitmap.Transform(converter);
                    AppendWicBitmapAsFrame(w, grayBitmap);
                }
                else
                {
                    AppendWicBitmapAsFrame(w, bitmap);
                }
            }
        }

        /// <summary>
        /// The writer and the image arrive as interfaces and are cast back to the WIC types. A
        /// COMException while the writer uses no compression becomes a TiffExportException with the
        /// BigTiff code; in other cases the exception is rethrown.
        /// </summary>
        private static void AppendWicBitmapAsFrame(IDisposable writer, IImage bitmap)
        {
            try
            {
                (writer as GcWicTiffWriter).AppendFrame(bitmap as GcWicBitmap);
            }
            catch (System.Runtime.InteropServices.COMException ex)
            {
                if ((writer as GcWicTiffWriter).CompressionMethod == WicTiffCompression.WicTiffCompressionNone)
                {
                    throw new TiffExportException(Resources.BigTiffExceptionMessage, ex, TiffExportException.ErrorCodes.BigTiffExceptionMessage);
                }
                throw;
            }
        }

        /// <summary>
        /// Uses the same size rule as CreateBitmap, so 8.5 at 200 dpi gives 1700 pixels. Any
        /// failure is reported with the CreateBitmap error code.
        /// </summary>
        private static IImage CreateWicBitmap(Page page, int dpiX, int dpiY)
        {
            try
            {
                return new GcWicBitmap((int)(page.Size.Width * dpiX), (int)(page.Size.Height * dpiY), false, dpiX, dpiY) as IImage;
            }
            catch (Exception e)
            {
                throw new TiffExportException(Resources.CreateBitmapExceptionMessage, e, TiffExportException.ErrorCodes.CreateBitmapExceptionMessage);
            }
        }

        /// <summary>
        /// Maps each public scheme to the integer that ExportWic casts to WicTiffCompression for
        /// the writer; undefined values throw ArgumentOutOfRangeException.
        /// </summary>
        private static int ConvertCompressionWic(CompressionScheme compression)
        {
            switch (compression)
            {
                case CompressionScheme.None:
                    return 1;
                case CompressionScheme.Ccitt3:
                    return 2;
                case CompressionScheme.Rle:
                    return 5;
                case CompressionScheme.Lzw:
                    return 4;
                case CompressionScheme.Ccitt4:
                    return 3;
                default:
                    throw new ArgumentOutOfRangeException(nameof(compression), compression, null);
            }
        }
    }
}
