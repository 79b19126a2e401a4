using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable MemberCanBePrivate.Global

    [ComConversionLoss]
    [Guid("00000114-0000-0000-C000-000000000046")]
    [ComImport]
    [InterfaceType(1)]
    public interface IOleWindow
    {
        /// <summary>
        /// This is the base of IOleInPlaceUIWindow; these two slots have to match the first two
        /// slots there.
        /// </summary>
        void GetWindow(out nint phwnd);

        /// <summary>
        /// The HRESULT comes back unchanged, so a failure here never throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int ContextSensitiveHelp(int fEnterMode);
    }

    // ReSharper restore MemberCanBePrivate.Global
    // ReSharper restore InconsistentNaming
}
