/*
 * Imports the OLE in-place UI window interface by vtable (InterfaceType 1 is IUnknown), so slots
 * follow declaration order. That is why GetWindow and ContextSensitiveHelp come first. Failed
 * HRESULTs become exceptions, except in ContextSensitiveHelp, whose PreserveSig returns the raw
 * status.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.COMInterfaces
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable MemberCanBePrivate.Global

    [Guid("00000115-0000-0000-C000-000000000046")]
    [ComImport]
    [InterfaceType(1)]
    public interface IOleInPlaceUIWindow
    {
        void GetWindow(out nint phwnd);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int ContextSensitiveHelp(int fEnterMode);

        void GetBorder(ref RECT lprectBorder);

        void RequestBorderSpace([In] ref RECT pborderwidths);

        void SetBorderSpace([In] ref RECT pborderwidths);

        void SetActiveObject([In] [MarshalAs(UnmanagedType.Interface)] object activatedObject, string pszObjName);
    }

    // ReSharper restore MemberCanBePrivate.Global
    // ReSharper restore InconsistentNaming
}
