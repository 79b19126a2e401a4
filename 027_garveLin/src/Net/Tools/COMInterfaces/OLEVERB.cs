using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable FieldCanBeMadeReadOnly.Global

    [ComVisible(true)]
    [ComConversionLoss]
    public struct OLEVERB
    {
        /// <summary>
        /// A verb number handed to IOleObject.DoVerb.
        /// </summary>
        public int lVerb;

        public string lpszVerbName;

        public uint fuFlags;

        public uint grfAttribs;
    }

    // ReSharper restore FieldCanBeMadeReadOnly.Global
    // ReSharper restore InconsistentNaming
}
