using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComVisible(true)]
    [ComConversionLoss]
    public struct OLECMD
    {
        public uint cmdID;

        /// <summary>
        /// Holds the command state flags that come back for cmdID.
        /// </summary>
        public uint cmdf;
    }

    // ReSharper restore InconsistentNaming
}
