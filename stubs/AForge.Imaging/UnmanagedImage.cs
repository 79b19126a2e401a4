// Stand-in for AForge.Imaging (not served): an image as a managed pixel buffer.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace AForge.Imaging
{
    public class UnsupportedImageFormatException : ArgumentException
    {
        public UnsupportedImageFormatException(string message) : base(message) { }
    }

    /// <summary>
    /// Channel offsets of a pixel in memory (blue first).
    /// </summary>
    public static class RGB
    {
        public const short R = 2;
        public const short G = 1;
        public const short B = 0;
        public const short A = 3;
    }

    /// <summary>
    /// Pixels of an 8 bpp gray, 24 bpp or 32 bpp image, rows packed without padding.
    /// </summary>
    public class UnmanagedImage
    {
        public int Width { get; }
        public int Height { get; }
        public PixelFormat PixelFormat { get; }
        public int PixelSize { get; }
        public byte[] Data { get; }

        public UnmanagedImage(int width, int height, PixelFormat format)
        {
            Width = width;
            Height = height;
            PixelFormat = format;
            PixelSize = SizeOf(format);
            Data = new byte[width * height * PixelSize];
        }

        /// <summary>
        /// Rows are packed here, so Stride is Width times PixelSize (for example 10 × 3 = 30 bytes
        /// at 24 bpp); in AForge the stride comes from the locked bitmap and can include row
        /// padding.
        /// </summary>
        public int Stride => Width * PixelSize;

        public byte this[int x, int y, int channel]
        {
            get => Data[(y * Width + x) * PixelSize + channel];
            set => Data[(y * Width + x) * PixelSize + channel] = value;
        }

        public static int SizeOf(PixelFormat format)
        {
            switch (format)
            {
                case PixelFormat.Format8bppIndexed: return 1;
                case PixelFormat.Format24bppRgb: return 3;
                case PixelFormat.Format32bppRgb:
                case PixelFormat.Format32bppArgb:
                case PixelFormat.Format32bppPArgb: return 4;
                // Only 8, 24 and 32 bpp formats are taken here; AForge also accepts 16 bpp gray
                // and 48 and 64 bpp images.
                default: throw new UnsupportedImageFormatException("Unsupported pixel format of the source image: " + format);
            }
        }

        public static UnmanagedImage FromBitmap(Bitmap bitmap)
        {
            var image = new UnmanagedImage(bitmap.Width, bitmap.Height, bitmap.PixelFormat);
            image.Copy(bitmap, ImageLockMode.ReadOnly);
            return image;
        }

        /// <summary>
        /// 8 bpp images get a gray palette, so that the index is the gray value.
        /// </summary>
        public Bitmap ToManagedImage()
        {
            var bitmap = new Bitmap(Width, Height, PixelFormat);
            if (PixelFormat == PixelFormat.Format8bppIndexed)
            {
                var palette = bitmap.Palette;
                for (var i = 0; i < 256; i++)
                    palette.Entries[i] = Color.FromArgb(i, i, i);
                bitmap.Palette = palette;
            }
            CopyTo(bitmap);
            return bitmap;
        }

        public void CopyTo(Bitmap bitmap) => Copy(bitmap, ImageLockMode.WriteOnly);

        private void Copy(Bitmap bitmap, ImageLockMode mode)
        {
            var data = bitmap.LockBits(new Rectangle(0, 0, Width, Height), mode, PixelFormat);
            try
            {
                for (var y = 0; y < Height; y++)
                {
                    var row = data.Scan0 + y * data.Stride;
                    if (mode == ImageLockMode.ReadOnly)
                        Marshal.Copy(row, Data, y * Stride, Stride);
                    else
                        Marshal.Copy(Data, y * Stride, row, Stride);
                }
            }
            finally
            {
                bitmap.UnlockBits(data);
            }
        }
    }
}
