using System;

namespace garveLin.Net.Tools.Uniscribe.Core
{
    /// <summary>
    /// The handle of a Uniscribe string analysis (SCRIPT_STRING_ANALYSIS); a default value holds none.
    /// </summary>
    public struct ScriptStringAnalysis
    {
        internal IntPtr Handle;

        public bool IsValid => Handle != IntPtr.Zero;

        /// <summary>
        /// Frees the analysis; an empty one is left as it is.
        /// </summary>
        public void Free()
        {
            if (IsValid)
                USP.ScriptStringFree(ref Handle);
            Handle = IntPtr.Zero;
        }
    }
}
