using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComVisible(true)]
    [ComConversionLoss]
    public struct SIZEL
    {
        /// <summary>
        /// Same layout as SIZE, kept as its own type for IOleObject extents.
        /// </summary>
        public int cx;

        public int cy;
    }

    // ReSharper restore InconsistentNaming
}
