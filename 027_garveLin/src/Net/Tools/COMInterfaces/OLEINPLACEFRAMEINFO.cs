/*
 * Mirrors the frame details a container hands an in-place object; cb holds the struct size, and
 * haccel with cAccelEntries describes the accelerator table.
 */
using System;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComConversionLoss]
    public struct OLEINPLACEFRAMEINFO
    {
        public uint cb;

        public int fMDIApp;

        public IntPtr hwndFrame;

        public IntPtr haccel;

        public uint cAccelEntries;
    }

    // ReSharper restore InconsistentNaming
}
