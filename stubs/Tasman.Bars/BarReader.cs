// Stand-in for Tasman.Bars (not served): the members our barcode engine calls, read by ZXing.Net.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ZXing;

namespace Tasman.Bars
{
    [Flags]
    public enum Symbologies
    {
        None = 0,
        Code39 = 1,
        Datamatrix = 2,
        EAN13 = 4,
        EAN8 = 8,
        ITF = 16,
        MicroQR26x26 = 32,
        PDF417 = 64,
        QR37x37 = 128,
    }

    public enum Directions
    {
        Horizontal,
        Vertical,
        All,
    }

    public class ReadOpts
    {
        public Directions Direction { get; set; } = Directions.Horizontal;
        /// <summary>The most codes to return; 0 returns all.</summary>
        public int ScanBarsToRead { get; set; }
        /// <summary>Line distance of the scan in pixels; ZXing chooses its own.</summary>
        public int ScanInterval { get; set; } = 5;
        public Symbologies Symbology { get; set; } = Symbologies.Code39;
    }

    public class BarCode
    {
        public Rectangle BoundingRect { get; internal set; }
        public string DataString { get; internal set; }
        public Symbologies Symbology { get; internal set; }
    }

    public class BarReader
    {
        private static readonly Dictionary<Symbologies, BarcodeFormat> Formats = new Dictionary<Symbologies, BarcodeFormat>
        {
            { Symbologies.Code39, BarcodeFormat.CODE_39 },
            { Symbologies.Datamatrix, BarcodeFormat.DATA_MATRIX },
            { Symbologies.EAN13, BarcodeFormat.EAN_13 },
            { Symbologies.EAN8, BarcodeFormat.EAN_8 },
            { Symbologies.ITF, BarcodeFormat.ITF },
            { Symbologies.PDF417, BarcodeFormat.PDF_417 },
            { Symbologies.QR37x37, BarcodeFormat.QR_CODE },
            { Symbologies.MicroQR26x26, BarcodeFormat.QR_CODE },
        };

        private readonly Bitmap image;

        public BarReader(Bitmap image)
        {
            this.image = image;
        }

        public BarCode[] ReadBars(ReadOpts options)
        {
            var wanted = Formats.Where(f => (options.Symbology & f.Key) != 0).ToList();
            if (wanted.Count == 0)
                return new BarCode[0];
            var reader = new BarcodeReader { AutoRotate = options.Direction != Directions.Horizontal };
            reader.Options.TryHarder = true;
            reader.Options.PossibleFormats = wanted.Select(f => f.Value).Distinct().ToList();
            var codes = (reader.DecodeMultiple(image) ?? new Result[0]).Select(result => new BarCode
            {
                DataString = result.Text,
                Symbology = wanted.First(f => f.Value == result.BarcodeFormat).Key,
                BoundingRect = Bounds(result.ResultPoints),
            });
            return (options.ScanBarsToRead > 0 ? codes.Take(options.ScanBarsToRead) : codes).ToArray();
        }

        private static Rectangle Bounds(ResultPoint[] points)
        {
            if (points == null || points.Length == 0)
                return Rectangle.Empty;
            int left = (int)points.Min(p => p.X), top = (int)points.Min(p => p.Y);
            return Rectangle.FromLTRB(left, top, (int)Math.Ceiling(points.Max(p => p.X)), (int)Math.Ceiling(points.Max(p => p.Y)));
        }
    }
}
