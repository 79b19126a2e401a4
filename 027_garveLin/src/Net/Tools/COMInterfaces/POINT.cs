using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComVisible(true)]
    [ComConversionLoss]
    public struct POINT
    {
        /// <summary>
        /// Signed coordinates, so negative values are allowed.
        /// </summary>
        public int x;

        public int y;
    }

    // ReSharper restore InconsistentNaming
}
