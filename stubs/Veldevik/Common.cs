// Stand-in for the editor core's Veldevik.Common namespace: only the members that our parts and 007 call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Veldevik.Common
{
    /// <summary>A span of text between two (column, line) points.</summary>
    public interface IRange
    {
        Point StartPoint { get; set; }
        Point EndPoint { get; set; }
    }

    public interface IFileRange : IRange, ICloneable
    {
        string FileName { get; set; }
        string SourceText { get; set; }
    }

    public interface IRangeList : IList<IRange>
    {
    }

    public interface IControl
    {
    }

    /// <summary>Receives notifications of a shared source, such as a solution that several parsers work in.</summary>
    public interface INotifier
    {
        void Notification(object sender, EventArgs e);
    }

    public class Range : IRange
    {
        public Range() { }

        public Range(Point startPoint, Point endPoint)
        {
            StartPoint = startPoint;
            EndPoint = endPoint;
        }

        public Point StartPoint { get; set; }
        public Point EndPoint { get; set; }

        public override string ToString() => $"{StartPoint} - {EndPoint}";
    }

    public class FileRange : Range, IFileRange
    {
        public FileRange() { }

        public FileRange(Point startPoint, Point endPoint, string fileName, string sourceText)
            : base(startPoint, endPoint)
        {
            FileName = fileName;
            SourceText = sourceText;
        }

        public string FileName { get; set; }
        public string SourceText { get; set; }

        public object Clone() => new FileRange(StartPoint, EndPoint, FileName, SourceText);
    }

    public class RangeList : List<IRange>, IRangeList
    {
        /// <summary>Copies the ranges into list; returns how many.</summary>
        public int GetRanges(IList<IRange> list)
        {
            foreach (var r in this) list.Add(r);
            return Count;
        }
    }

    public static class StringExtensions
    {
        /// <summary>The text with HTML special characters escaped.</summary>
        public static string ToHtml(this string text) => System.Net.WebUtility.HtmlEncode(text ?? string.Empty);
    }

    /// <summary>Where a symbol is declared: the file and the (zero-based) line and column.</summary>
    public class SymbolLocation
    {
        public string FileName { get; set; }
        public int Line { get; set; }
        public int Column { get; set; }
        public object Symbol { get; set; }
    }

    /// <summary>A list kept sorted by a comparer; FindFirst finds the first item that compares equal.</summary>
    public class SortList<T> : List<T>
    {
        public bool FindFirst(T key, out int index, IComparer<T> comparer)
        {
            int lo = 0, hi = Count - 1;
            index = -1;
            while (lo <= hi)
            {
                int mid = (lo + hi) / 2;
                int c = comparer.Compare(this[mid], key);
                if (c == 0) { index = mid; hi = mid - 1; }
                else if (c < 0) lo = mid + 1;
                else hi = mid - 1;
            }
            if (index < 0) index = lo;
            return index >= 0 && index < Count && comparer.Compare(this[index], key) == 0;
        }
    }

    public static class MessageBoxHandler
    {
        public static DialogResult Show(string text) => MessageBox.Show(text);

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.None)
            => MessageBox.Show(text, caption, buttons, icon);
    }

    public static class PathUtilities
    {
        public static string NormalizePathSeparators(string path)
            => path?.Replace(Path.AltDirectorySeparatorChar == '/' && Path.DirectorySeparatorChar == '\\' ? '/' : '\\', Path.DirectorySeparatorChar);
    }

    public static class MathUtilities
    {
        public static int Clamp(int value, int min, int max) => value < min ? min : value > max ? max : value;
    }

    public static class DisplayScaling
    {
        private static float? scale;

        /// <summary>The screen's DPI over 96; 1 where no display can be opened (such as a test run without X).</summary>
        private static float Scale
        {
            get
            {
                if (scale == null)
                {
                    try
                    {
                        using (var g = Graphics.FromHwnd(IntPtr.Zero))
                            scale = g.DpiX / 96f;
                    }
                    catch (NotSupportedException)
                    {
                        scale = 1f;
                    }
                }
                return scale.Value;
            }
        }

        public static int AutoScale(int value) => (int)Math.Round(value * Scale);
    }

    public static class CommandLinePathResolver
    {
        /// <summary>Finds an executable on the PATH, trying the usual Windows extensions too.</summary>
        public static string TryGetFullPathForCommand(string command)
        {
            if (File.Exists(command)) return Path.GetFullPath(command);
            var exts = new[] { "", ".exe", ".cmd", ".bat" };
            foreach (var dir in (Environment.GetEnvironmentVariable("PATH") ?? string.Empty).Split(Path.PathSeparator))
            {
                foreach (var ext in exts)
                {
                    try
                    {
                        var full = Path.Combine(dir.Trim('"'), command + ext);
                        if (File.Exists(full)) return full;
                    }
                    catch (ArgumentException) { }
                }
            }
            return null;
        }
    }

    public static class ColorHelper
    {
        public static string ColorToHtml(Color color) => ColorTranslator.ToHtml(Color.FromArgb(color.R, color.G, color.B));

        /// <summary>Parses #RGB, #RRGGBB or #RRGGBBAA.</summary>
        public static Color HexToColor(string hex)
        {
            if (string.IsNullOrEmpty(hex)) return Color.Empty;
            hex = hex.TrimStart('#');
            if (hex.Length == 3) hex = string.Concat(hex[0], hex[0], hex[1], hex[1], hex[2], hex[2]);
            int r = Convert.ToInt32(hex.Substring(0, 2), 16), g = Convert.ToInt32(hex.Substring(2, 2), 16), b = Convert.ToInt32(hex.Substring(4, 2), 16);
            int a = hex.Length >= 8 ? Convert.ToInt32(hex.Substring(6, 2), 16) : 255;
            return Color.FromArgb(a, r, g, b);
        }
    }

    /// <summary>An image list that keeps the alpha channel of its images.</summary>
    public class AlphaImageList : IDisposable
    {
        public List<Image> Images { get; } = new List<Image>();
        public Size ImageSize { get; set; } = new Size(16, 16);

        public void Dispose()
        {
            foreach (var image in Images) image.Dispose();
            Images.Clear();
        }
    }

    public static class ImageListHelper
    {
        /// <summary>Cuts a horizontal strip of square images from an embedded resource; empty when there is none.</summary>
        public static ImageList FastLoadImageListFromStrip(Assembly assembly, string resourceName)
        {
            var list = new ImageList { ColorDepth = ColorDepth.Depth32Bit };
            foreach (var image in AlphaImageListHelper.LoadStrip(assembly, resourceName, out var size))
            {
                list.ImageSize = size;
                list.Images.Add(image);
            }
            return list;
        }
    }

    public static class AlphaImageListHelper
    {
        public static AlphaImageList FastLoadImageListFromStrip(Assembly assembly, string resourceName)
        {
            var list = new AlphaImageList();
            list.Images.AddRange(LoadStrip(assembly, resourceName, out var size));
            list.ImageSize = size;
            return list;
        }

        internal static IEnumerable<Image> LoadStrip(Assembly assembly, string resourceName, out Size size)
        {
            var images = new List<Image>();
            size = new Size(16, 16);
            using (var stream = assembly.GetManifestResourceStream(resourceName))
            {
                if (stream == null) return images;
                using (var strip = new Bitmap(stream))
                {
                    int side = strip.Height;
                    size = new Size(side, side);
                    for (int x = 0; x + side <= strip.Width; x += side)
                        images.Add(strip.Clone(new Rectangle(x, 0, side, side), strip.PixelFormat));
                }
            }
            return images;
        }
    }
}
