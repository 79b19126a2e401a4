using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.Uniscribe
{
    /// <summary>
    /// The text state of a device context (gdi32.dll) that Uniscribe output uses.
    /// </summary>
    public static class GDI
    {
        /// <summary>Returns the previous text color.</summary>
        public static Color SetTextColor(IntPtr hdc, Color color) => ColorTranslator.FromWin32(SetTextColor(hdc, ColorTranslator.ToWin32(color)));

        /// <summary>Returns the previous background color.</summary>
        public static Color SetBkColor(IntPtr hdc, Color color) => ColorTranslator.FromWin32(SetBkColor(hdc, ColorTranslator.ToWin32(color)));

        /// <summary>Selects a GDI object (a font) into hdc and returns the one it replaces.</summary>
        [DllImport("gdi32.dll")]
        public static extern IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobj);

        [DllImport("gdi32.dll")]
        public static extern bool DeleteObject(IntPtr hObject);

        /// <summary>Sets the TA_* alignment flags and returns the previous ones.</summary>
        [DllImport("gdi32.dll")]
        public static extern int SetTextAlign(IntPtr hdc, int fMode);

        [DllImport("gdi32.dll", EntryPoint = "SetTextColor")]
        private static extern int SetTextColor(IntPtr hdc, int crColor);

        [DllImport("gdi32.dll", EntryPoint = "SetBkColor")]
        private static extern int SetBkColor(IntPtr hdc, int crColor);
    }
}
