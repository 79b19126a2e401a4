/*
 * Mirrors the Win32 RECT as four ints laid out in declared order, left, top, right, bottom, and
 * passed to border calls by reference.
 */
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming

    [ComVisible(true)]
    [ComConversionLoss]
    public struct RECT
    {
        public int left;

        public int top;

        public int right;

        public int bottom;
    }

    // ReSharper restore InconsistentNaming
}
