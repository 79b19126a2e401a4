/*
 * Decides whether the WIC imaging path can be used: only on Windows NT platforms, and only if
 * GcWicBitmap reports both imaging and graphics support.
 */
using System;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using GrapeCity.Documents.Imaging.Windows;

namespace GrapeCity.ActiveReports.Core.Export.Tiff.Section.Platform
{
    internal static class WicSupport
    {
        public static bool IsSupported
        {
            get
            {
                if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                {
                    return false;
                }

                // Any exception from the probe is traced and treated as no support, so callers
                // fall back instead of failing.
                try
                {
                    return GetWicSupported();
                }
                catch (Exception e) { Trace.WriteLine(e); }
                return false;
            }
        }

        /// <summary>
        /// Keeping the GcWicBitmap references in a separate non-inlined method means a failure to
        /// load those types happens at this call inside the try block, not when IsSupported itself
        /// is compiled.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private static bool GetWicSupported()
        {
            return GcWicBitmap.IsSupported && GcWicBitmap.GraphicsSupported;
        }
    }
}
