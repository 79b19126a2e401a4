using System;
using System.Runtime.InteropServices;
using garveLin.Net.Tools.Uniscribe.Core;

namespace garveLin.Net.Tools.Uniscribe
{
    /// <summary>
    /// The string functions of Uniscribe (usp10.dll): analyse a string once, then draw or measure it.
    /// A failing call throws the exception of its HRESULT.
    /// </summary>
    public static class USP
    {
        /// <summary>
        /// Analyses text for output on hdc; the pointer arguments (control, state, tab definition,
        /// classes) may be zero, dx may be null.
        /// </summary>
        public static ScriptStringAnalysis ScriptStringAnalyse(IntPtr hdc, string text, int charset, StringAnalysisFlags flags, int reqWidth,
            IntPtr control, IntPtr state, int[] dx, IntPtr tabdef, IntPtr inClass)
        {
            var ssa = new ScriptStringAnalysis();
            // The glyph buffer size Uniscribe asks for: one and a half glyphs a character plus 16.
            Marshal.ThrowExceptionForHR(ScriptStringAnalyse(hdc, text, text.Length, text.Length * 3 / 2 + 16, charset, flags, reqWidth,
                control, state, dx, tabdef, inClass, out ssa.Handle));
            return ssa;
        }

        /// <summary>
        /// Draws the analysed string at x, y; characters from selStart to selEnd are drawn selected.
        /// </summary>
        public static void ScriptStringOut(ScriptStringAnalysis ssa, int x, int y, StringOutFlags options, Rect clip, int selStart, int selEnd, bool disabled)
        {
            Marshal.ThrowExceptionForHR(ScriptStringOut(ssa.Handle, x, y, options, ref clip, selStart, selEnd, disabled));
        }

        /// <summary>
        /// The x position of the leading (or, with trailing, the trailing) edge of character cp.
        /// </summary>
        public static int ScriptStringCPtoX(ScriptStringAnalysis ssa, int cp, bool trailing)
        {
            Marshal.ThrowExceptionForHR(ScriptStringCPtoX(ssa.Handle, cp, trailing, out int x));
            return x;
        }

        [DllImport("usp10.dll", CharSet = CharSet.Unicode)]
        private static extern int ScriptStringAnalyse(IntPtr hdc, string pString, int cString, int cGlyphs, int iCharset, StringAnalysisFlags dwFlags,
            int iReqWidth, IntPtr psControl, IntPtr psState, int[] piDx, IntPtr pTabdef, IntPtr pbInClass, out IntPtr pssa);

        [DllImport("usp10.dll")]
        private static extern int ScriptStringOut(IntPtr ssa, int iX, int iY, StringOutFlags uOptions, ref Rect prc, int iMinSel, int iMaxSel, bool fDisabled);

        [DllImport("usp10.dll")]
        private static extern int ScriptStringCPtoX(IntPtr ssa, int icp, bool fTrailing, out int pX);

        [DllImport("usp10.dll")]
        internal static extern int ScriptStringFree(ref IntPtr pssa);
    }
}
