// Stand-in for AForge.Imaging.Filters (not served): the filters our image processing calls.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;

namespace AForge.Imaging.Filters
{
    public interface IFilter
    {
        Bitmap Apply(Bitmap image);
    }

    public interface IInPlaceFilter
    {
        void ApplyInPlace(Bitmap image);
    }

    internal static class Formats
    {
        public static Dictionary<PixelFormat, PixelFormat> Same(params PixelFormat[] formats) => formats.ToDictionary(f => f, f => f);

        public static readonly PixelFormat[] All = { PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb, PixelFormat.Format32bppRgb, PixelFormat.Format32bppArgb, PixelFormat.Format32bppPArgb };

        public static UnmanagedImage Check(Bitmap image, Dictionary<PixelFormat, PixelFormat> translations)
        {
            if (!translations.ContainsKey(image.PixelFormat))
                throw new UnsupportedImageFormatException("Source pixel format is not supported by the filter: " + image.PixelFormat);
            return UnmanagedImage.FromBitmap(image);
        }
    }

    /// <summary>
    /// A filter that makes a new image, of the format FormatTranslations names for the source.
    /// </summary>
    public abstract class BaseFilter : IFilter
    {
        public abstract Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; }

        protected virtual Size CalculateNewImageSize(UnmanagedImage source) => new Size(source.Width, source.Height);

        protected abstract void ProcessFilter(UnmanagedImage source, UnmanagedImage destination);

        public Bitmap Apply(Bitmap image)
        {
            var source = Formats.Check(image, FormatTranslations);
            var size = CalculateNewImageSize(source);
            var destination = new UnmanagedImage(size.Width, size.Height, FormatTranslations[image.PixelFormat]);
            ProcessFilter(source, destination);
            return destination.ToManagedImage();
        }
    }

    /// <summary>
    /// A filter that changes the pixels of the image it gets.
    /// </summary>
    public abstract class BaseInPlaceFilter : IFilter, IInPlaceFilter
    {
        public virtual Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(Formats.All);

        protected abstract void ProcessFilter(UnmanagedImage image);

        public Bitmap Apply(Bitmap image)
        {
            var pixels = Formats.Check(image, FormatTranslations);
            ProcessFilter(pixels);
            return pixels.ToManagedImage();
        }

        public void ApplyInPlace(Bitmap image)
        {
            var pixels = Formats.Check(image, FormatTranslations);
            ProcessFilter(pixels);
            pixels.CopyTo(image);
        }
    }

    /// <summary>
    /// A neighbourhood filter: each result pixel is computed from an unchanged copy of the source.
    /// </summary>
    public abstract class BaseUsingCopyPartialFilter : BaseInPlaceFilter
    {
        protected abstract byte ProcessPixel(UnmanagedImage source, int x, int y, int channel);

        protected override void ProcessFilter(UnmanagedImage image)
        {
            var source = new UnmanagedImage(image.Width, image.Height, image.PixelFormat);
            Array.Copy(image.Data, source.Data, image.Data.Length);
            var channels = Math.Min(3, image.PixelSize);
            for (var y = 0; y < image.Height; y++)
                for (var x = 0; x < image.Width; x++)
                    for (var c = 0; c < channels; c++)
                        image[x, y, c] = ProcessPixel(source, x, y, c);
        }

        /// <summary>
        /// The values of the pixels around (x, y) whose kernel entry passes the test, inside the image.
        /// </summary>
        protected static IEnumerable<(byte value, int weight)> Neighbourhood(UnmanagedImage source, int x, int y, int channel, int[,] kernel)
        {
            var radiusY = kernel.GetLength(0) / 2;
            var radiusX = kernel.GetLength(1) / 2;
            for (var i = 0; i < kernel.GetLength(0); i++)
                for (var j = 0; j < kernel.GetLength(1); j++)
                {
                    int nx = x + j - radiusX, ny = y + i - radiusY;
                    if (nx >= 0 && ny >= 0 && nx < source.Width && ny < source.Height)
                        yield return (source[nx, ny, channel], kernel[i, j]);
                }
        }

        protected static int[,] Square(int size, int value)
        {
            var kernel = new int[size, size];
            for (var i = 0; i < size; i++)
                for (var j = 0; j < size; j++)
                    kernel[i, j] = value;
            return kernel;
        }
    }

    public class FiltersSequence : IFilter
    {
        private readonly IFilter[] filters;

        public FiltersSequence(params IFilter[] filters)
        {
            this.filters = filters;
        }

        public Bitmap Apply(Bitmap image)
        {
            var result = image;
            foreach (var filter in filters)
            {
                var next = filter.Apply(result);
                if (result != image) result.Dispose();
                result = next;
            }
            return result;
        }
    }

    public class Grayscale : BaseFilter
    {
        public static class CommonAlgorithms
        {
            public static readonly Grayscale BT709 = new Grayscale(0.2125, 0.7154, 0.0721);
            public static readonly Grayscale RMY = new Grayscale(0.5, 0.419, 0.081);
            public static readonly Grayscale Y = new Grayscale(0.299, 0.587, 0.114);
        }

        public readonly double RedCoefficient, GreenCoefficient, BlueCoefficient;

        public Grayscale(double cr, double cg, double cb)
        {
            RedCoefficient = cr;
            GreenCoefficient = cg;
            BlueCoefficient = cb;
        }

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.All.Skip(1).ToDictionary(f => f, f => PixelFormat.Format8bppIndexed);

        protected override void ProcessFilter(UnmanagedImage source, UnmanagedImage destination)
        {
            for (var y = 0; y < source.Height; y++)
                for (var x = 0; x < source.Width; x++)
                    destination[x, y, 0] = (byte)Math.Min(255, RedCoefficient * source[x, y, RGB.R] + GreenCoefficient * source[x, y, RGB.G] + BlueCoefficient * source[x, y, RGB.B]);
        }
    }

    public class GrayscaleToRGB : BaseFilter
    {
        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = new Dictionary<PixelFormat, PixelFormat> { { PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb } };

        protected override void ProcessFilter(UnmanagedImage source, UnmanagedImage destination)
        {
            for (var i = 0; i < source.Data.Length; i++)
                destination.Data[3 * i] = destination.Data[3 * i + 1] = destination.Data[3 * i + 2] = source.Data[i];
        }
    }

    public class ExtractChannel : BaseFilter
    {
        private readonly short channel;

        public ExtractChannel(short channel)
        {
            this.channel = channel;
        }

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.All.Skip(1).ToDictionary(f => f, f => PixelFormat.Format8bppIndexed);

        protected override void ProcessFilter(UnmanagedImage source, UnmanagedImage destination)
        {
            for (var y = 0; y < source.Height; y++)
                for (var x = 0; x < source.Width; x++)
                    destination[x, y, 0] = source[x, y, channel];
        }
    }

    public class Crop : BaseFilter
    {
        private readonly Rectangle rect;

        public Crop(Rectangle rect)
        {
            this.rect = rect;
        }

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(Formats.All);

        protected override Size CalculateNewImageSize(UnmanagedImage source) => rect.Size;

        /// <summary>
        /// Parts of the rectangle outside the source stay black.
        /// </summary>
        protected override void ProcessFilter(UnmanagedImage source, UnmanagedImage destination)
        {
            for (var y = 0; y < rect.Height; y++)
                for (var x = 0; x < rect.Width; x++)
                {
                    int sx = rect.X + x, sy = rect.Y + y;
                    if (sx < 0 || sy < 0 || sx >= source.Width || sy >= source.Height) continue;
                    for (var c = 0; c < source.PixelSize; c++)
                        destination[x, y, c] = source[sx, sy, c];
                }
        }
    }

    /// <summary>
    /// Samples the source bilinearly at a position that a subclass computes for each result pixel.
    /// </summary>
    public abstract class BaseSamplingFilter : BaseFilter
    {
        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(Formats.All);

        protected static bool Sample(UnmanagedImage source, double sx, double sy, int channel, out byte value)
        {
            value = 0;
            if (sx < -0.5 || sy < -0.5 || sx > source.Width - 0.5 || sy > source.Height - 0.5) return false;
            sx = Math.Max(0, Math.Min(source.Width - 1, sx));
            sy = Math.Max(0, Math.Min(source.Height - 1, sy));
            int x0 = (int)sx, y0 = (int)sy;
            int x1 = Math.Min(x0 + 1, source.Width - 1), y1 = Math.Min(y0 + 1, source.Height - 1);
            double fx = sx - x0, fy = sy - y0;
            var top = source[x0, y0, channel] * (1 - fx) + source[x1, y0, channel] * fx;
            var bottom = source[x0, y1, channel] * (1 - fx) + source[x1, y1, channel] * fx;
            value = (byte)Math.Round(top * (1 - fy) + bottom * fy);
            return true;
        }
    }

    public class ResizeBilinear : BaseSamplingFilter
    {
        private readonly int newWidth, newHeight;

        public ResizeBilinear(int newWidth, int newHeight)
        {
            this.newWidth = newWidth;
            this.newHeight = newHeight;
        }

        protected override Size CalculateNewImageSize(UnmanagedImage source) => new Size(newWidth, newHeight);

        protected override void ProcessFilter(UnmanagedImage source, UnmanagedImage destination)
        {
            double scaleX = (double)source.Width / newWidth, scaleY = (double)source.Height / newHeight;
            for (var y = 0; y < newHeight; y++)
                for (var x = 0; x < newWidth; x++)
                    for (var c = 0; c < source.PixelSize; c++)
                    {
                        Sample(source, (x + 0.5) * scaleX - 0.5, (y + 0.5) * scaleY - 0.5, c, out var value);
                        destination[x, y, c] = value;
                    }
        }
    }

    /// <summary>
    /// Turns the image counterclockwise by angle degrees around its centre. With keepSize the
    /// result has the source's size and the corners are cut; areas outside the source get FillColor.
    /// </summary>
    public abstract class BaseRotateFilter : BaseSamplingFilter
    {
        protected readonly double angle;
        protected readonly bool keepSize;

        public Color FillColor { get; set; } = Color.Black;

        protected BaseRotateFilter(double angle, bool keepSize)
        {
            this.angle = angle;
            this.keepSize = keepSize;
        }

        protected override Size CalculateNewImageSize(UnmanagedImage source)
        {
            if (keepSize) return new Size(source.Width, source.Height);
            double r = angle * Math.PI / 180, cos = Math.Abs(Math.Cos(r)), sin = Math.Abs(Math.Sin(r));
            return new Size((int)Math.Round(source.Width * cos + source.Height * sin), (int)Math.Round(source.Width * sin + source.Height * cos));
        }

        protected override void ProcessFilter(UnmanagedImage source, UnmanagedImage destination)
        {
            double r = angle * Math.PI / 180, cos = Math.Cos(r), sin = Math.Sin(r);
            double cxs = (source.Width - 1) / 2.0, cys = (source.Height - 1) / 2.0;
            double cxd = (destination.Width - 1) / 2.0, cyd = (destination.Height - 1) / 2.0;
            var gray = (byte)(0.2125 * FillColor.R + 0.7154 * FillColor.G + 0.0721 * FillColor.B);
            var fill = source.PixelSize == 1 ? new[] { gray } : new[] { FillColor.B, FillColor.G, FillColor.R, FillColor.A };
            for (var y = 0; y < destination.Height; y++)
                for (var x = 0; x < destination.Width; x++)
                {
                    double dx = x - cxd, dy = y - cyd;
                    double sx = cxs + dx * cos - dy * sin, sy = cys + dx * sin + dy * cos;
                    for (var c = 0; c < source.PixelSize; c++)
                        destination[x, y, c] = Sample(source, sx, sy, c, out var value) ? value : fill[c];
                }
        }
    }

    public class RotateBilinear : BaseRotateFilter
    {
        public RotateBilinear(double angle, bool keepSize) : base(angle, keepSize) { }
    }

    /// <summary>
    /// Samples bilinearly as well; the name is kept for the callers.
    /// </summary>
    public class RotateBicubic : BaseRotateFilter
    {
        public RotateBicubic(double angle, bool keepSize) : base(angle, keepSize) { }
    }

    public class Threshold : BaseInPlaceFilter
    {
        public int ThresholdValue { get; set; }

        public Threshold(int threshold)
        {
            ThresholdValue = threshold;
        }

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(PixelFormat.Format8bppIndexed);

        protected override void ProcessFilter(UnmanagedImage image)
        {
            for (var i = 0; i < image.Data.Length; i++)
                image.Data[i] = (byte)(image.Data[i] >= ThresholdValue ? 255 : 0);
        }
    }

    public class Invert : BaseInPlaceFilter
    {
        protected override void ProcessFilter(UnmanagedImage image)
        {
            for (var i = 0; i < image.Data.Length; i++)
                if (image.PixelSize != 4 || i % 4 != RGB.A)
                    image.Data[i] = (byte)(255 - image.Data[i]);
        }
    }

    public class Mirror : BaseInPlaceFilter
    {
        private readonly bool mirrorX, mirrorY;

        /// <summary>
        /// mirrorX swaps top and bottom, mirrorY swaps left and right.
        /// </summary>
        public Mirror(bool mirrorX, bool mirrorY)
        {
            this.mirrorX = mirrorX;
            this.mirrorY = mirrorY;
        }

        protected override void ProcessFilter(UnmanagedImage image)
        {
            var copy = (byte[])image.Data.Clone();
            for (var y = 0; y < image.Height; y++)
                for (var x = 0; x < image.Width; x++)
                {
                    int sx = mirrorY ? image.Width - 1 - x : x, sy = mirrorX ? image.Height - 1 - y : y;
                    Array.Copy(copy, (sy * image.Width + sx) * image.PixelSize, image.Data, (y * image.Width + x) * image.PixelSize, image.PixelSize);
                }
        }
    }

    /// <summary>
    /// Subtracts the overlay image (same size and format) from the image, clamped at 0.
    /// </summary>
    public class Subtract : BaseInPlaceFilter
    {
        private readonly Bitmap overlay;

        public Subtract(Bitmap overlayImage)
        {
            overlay = overlayImage;
        }

        protected override void ProcessFilter(UnmanagedImage image)
        {
            var other = UnmanagedImage.FromBitmap(overlay);
            for (var i = 0; i < image.Data.Length; i++)
                image.Data[i] = (byte)Math.Max(0, image.Data[i] - other.Data[i]);
        }
    }

    public class BinaryErosion3x3 : BaseUsingCopyPartialFilter
    {
        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(PixelFormat.Format8bppIndexed);

        protected override byte ProcessPixel(UnmanagedImage source, int x, int y, int channel)
            => Neighbourhood(source, x, y, channel, Square(3, 1)).Any(n => n.value == 0) ? (byte)0 : (byte)255;
    }

    public class BinaryDilatation3x3 : BaseUsingCopyPartialFilter
    {
        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(PixelFormat.Format8bppIndexed);

        protected override byte ProcessPixel(UnmanagedImage source, int x, int y, int channel)
            => Neighbourhood(source, x, y, channel, Square(3, 1)).Any(n => n.value != 0) ? (byte)255 : (byte)0;
    }

    /// <summary>
    /// Gray erosion: the minimum over the structuring element's entries of 1 (-1 is unused).
    /// </summary>
    public class Erosion : BaseUsingCopyPartialFilter
    {
        private readonly int[,] se;

        public Erosion(short[,] se)
        {
            this.se = new int[se.GetLength(0), se.GetLength(1)];
            Array.Copy(se, this.se, se.Length);
        }

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb);

        protected override byte ProcessPixel(UnmanagedImage source, int x, int y, int channel)
            => Neighbourhood(source, x, y, channel, se).Where(n => n.weight == 1).Select(n => n.value).DefaultIfEmpty(source[x, y, channel]).Min();
    }

    /// <summary>
    /// Weighted average over the kernel (3x3 of ones unless set).
    /// </summary>
    public class Mean : BaseUsingCopyPartialFilter
    {
        public int[,] Kernel { get; set; } = Square(3, 1);

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb);

        protected override byte ProcessPixel(UnmanagedImage source, int x, int y, int channel)
        {
            long sum = 0, weights = 0;
            foreach (var n in Neighbourhood(source, x, y, channel, Kernel))
            {
                sum += n.value * n.weight;
                weights += n.weight;
            }
            return weights == 0 ? source[x, y, channel] : (byte)Math.Max(0, Math.Min(255, sum / weights));
        }
    }

    public class GaussianBlur : Mean
    {
        public GaussianBlur(double sigma = 1.4, int size = 5)
        {
            var kernel = new int[size, size];
            var r = size / 2;
            for (var i = 0; i < size; i++)
                for (var j = 0; j < size; j++)
                    kernel[i, j] = (int)Math.Round(100 * Math.Exp(-((i - r) * (i - r) + (j - r) * (j - r)) / (2 * sigma * sigma)));
            Kernel = kernel;
        }
    }

    public class Median : BaseUsingCopyPartialFilter
    {
        public int Size { get; set; } = 3;

        public override Dictionary<PixelFormat, PixelFormat> FormatTranslations { get; } = Formats.Same(PixelFormat.Format8bppIndexed, PixelFormat.Format24bppRgb);

        protected override byte ProcessPixel(UnmanagedImage source, int x, int y, int channel)
        {
            var values = Neighbourhood(source, x, y, channel, Square(Size, 1)).Select(n => n.value).OrderBy(v => v).ToList();
            return values[values.Count / 2];
        }
    }
}
