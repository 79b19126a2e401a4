/*
 * Imports Word's application events as a dispatch interface, so members are matched by DispId
 * rather than by position. Only the window right-click (13) and double-click (14) events are
 * declared here.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

using garveLin.Net.Tools.Uniscribe;

namespace garveLin.Net.Tools.WinWordInterop
{
    // ReSharper disable InconsistentNaming
    // ReSharper disable UnusedMember.Global
    // ReSharper disable MethodOverloadWithOptionalParameter
    
    [TypeLibType(4240)]
    [Guid("00020A01-0000-0000-C000-000000000046")]
    [ComImport()]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ApplicationEvents4
    {
        /// <summary>
        /// Cancel is passed in and out by reference, so a handler that sets it to true hands that
        /// value back to Word, which then skips its own right-click handling.
        /// </summary>
        [DispId(13)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void WindowBeforeRightClick(
            [In][MarshalAs(UnmanagedType.Interface)] Selection Sel,
            [In][Out] ref bool Cancel);

        /// <summary>
        /// Same contract for double-click: setting Cancel to true hands the value back to Word.
        /// </summary>
        [DispId(14)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void WindowBeforeDoubleClick
        (
            [In][MarshalAs(UnmanagedType.Interface)] Selection Sel,
            [In][Out] ref bool Cancel);
    }

    // ReSharper restore MethodOverloadWithOptionalParameter
    // ReSharper restore UnusedMember.Global
    // ReSharper restore InconsistentNaming
}
