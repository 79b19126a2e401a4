namespace GrapeCity.ActiveReports.Core.Export.Tiff.Section
{
    /// <summary>
    /// The compression mode of TIFF export.
    /// </summary>
    public enum CompressionScheme
    {
        /// <summary>
        /// No compression.
        /// </summary>
        None,
        /// <summary>
        /// RLE compression.
        /// </summary>
        Rle,
        /// <summary>
        /// CCITT3 compression.
        /// </summary>
        Ccitt3,
        /// <summary>
        /// CCITT4 compression.
        /// </summary>
        Ccitt4,
        /// <summary>
        /// LZW compression.
        /// </summary>
        Lzw
    }

    /// <summary>
    /// Represents the TIFF export settings.
    /// </summary>
    public sealed class TiffSettings
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TiffSettings"/> class.
        /// </summary>
        public TiffSettings()
        {
            // With this default, output is one-bit CCITT unless the caller picks another scheme,
            // and Dither only matters for the two CCITT schemes.
            CompressionScheme = CompressionScheme.Ccitt3;
            // TiffExport repeats 200 and 196 as fallbacks for non-positive values, so change these
            // defaults there too.
            DpiX = 200;
            DpiY = 196;
        }

        /// <summary>
        /// The compression mode of TIFF export. The default value is <see cref="CompressionScheme.Ccitt3"/>.
        /// </summary>
        public CompressionScheme CompressionScheme { get; set; }

        /// <summary>
        /// If <c>true</c>, then the algorithm of dithering will be applied.
        /// </summary>
        public bool Dither { get; set; }

        /// <summary>
        /// The target horizontal resolution for RenderResult. The default value is 200.
        /// </summary>
        public int DpiX { get; set; }

        /// <summary>
        /// The target vertical resolution for RenderResult. The default value is 196.
        /// </summary>
        public int DpiY { get; set; }
    }
}
