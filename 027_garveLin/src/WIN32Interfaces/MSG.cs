using System;
using System.Runtime.InteropServices;

namespace WIN32Interfaces
{
    // ReSharper disable InconsistentNaming

    /// <summary>
    /// A window message as the message queue hands it over (winuser.h layout).
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct MSG
    {
        public IntPtr hwnd;
        public uint message;
        public IntPtr wParam;
        public IntPtr lParam;
        public uint time;
        public int pt_x;
        public int pt_y;
    }
}
