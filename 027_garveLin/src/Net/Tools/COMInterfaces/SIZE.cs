using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComVisible(true)]
    [ComConversionLoss]
    public struct SIZE
    {
        /// <summary>
        /// Width and height in the caller's units.
        /// </summary>
        public int cx;

        public int cy;
    }

    // ReSharper restore InconsistentNaming
}
