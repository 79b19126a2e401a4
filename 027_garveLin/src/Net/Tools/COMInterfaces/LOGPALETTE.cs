/*
 * Mirrors the GDI logical palette header: a version, an entry count, and a raw pointer to the
 * entries, which this struct neither allocates nor frees.
 */
using System;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComConversionLoss]
    public struct LOGPALETTE
    {
        public ushort palVersion;

        public ushort palNumEntries;

        [ComConversionLoss]
        [ComAliasName("Microsoft.VisualStudio.OLE.Interop.PALETTEENTRY")]
        public IntPtr palPalEntry;
    }

    // ReSharper restore InconsistentNaming
}
