using System;
using System.Runtime.InteropServices;

namespace mimevel.ericclient
{
    /// <summary>
    /// The encryption parameters of a call: the structure's version, the certificate handle and its PIN as UTF-8.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct eric_verschluesselungs_parameter
    {
        public uint version;
        public uint zertfikatHandle;
        public IntPtr pin;
    }
}
