using System.Drawing;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.Uniscribe.Core
{
    /// <summary>
    /// A Win32 RECT: left, top, right and bottom edges.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct Rect
    {
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;

        public Rect(Rectangle rc)
        {
            Left = rc.Left;
            Top = rc.Top;
            Right = rc.Right;
            Bottom = rc.Bottom;
        }
    }
}
