/*
 * Mirrors the OLE command text block; rgwz is a raw pointer to a caller-owned buffer whose
 * capacity is cwBuf and filled length cwActual.
 */
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [StructLayout(LayoutKind.Sequential, Pack = 4)]
    [ComConversionLoss]
    public struct OLECMDTEXT
    {
        public uint cmdtextf;

        public uint cwActual;

        public uint cwBuf;

        [ComConversionLoss]
        public nint rgwz;
    }

    // ReSharper restore InconsistentNaming
}
