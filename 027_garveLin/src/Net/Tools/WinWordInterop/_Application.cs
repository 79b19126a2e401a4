/*
 * Declares the late-bound COM interface to the Word application. It gives access to the documents,
 * the current selection, recent files, dialogs and the active printer, plus a Run method that
 * calls a macro by name. Every call is routed through IDispatch::Invoke by DispId, so the
 * placeholder members declared among the real ones keep their own ids without shifting any others.
 * Collections and the selection come back as further interop interfaces from this namespace.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    [ComImport]
    [Guid("00020970-0000-0000-C000-000000000046")]
    [TypeLibType(4304)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _Application
    {
        /// <summary>
        /// Each dummy member reserves only its DispId; calling one would invoke that id with no
        /// arguments and discard any result.
        /// </summary>
        [DispId(1000)]
        void dummy0x3e8();

        [DispId(1001)]
        void dummy0x3e9();

        [DispId(1002)]
        void dummy0x3ea();

        [DispId(0)]
        void dummy0();

        /// <summary>
        /// Documents is read-only and returns the open-document collection as a COM interface
        /// pointer.
        /// </summary>
        [DispId(6)]
        Documents Documents
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(6)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(2)]
        void dummy2();

        [DispId(3)]
        void dummy0x3();

        [DispId(4)]
        void dummy4();

        /// <summary>
        /// Selection returns the application's current selection interface, the way in to its text,
        /// range and words.
        /// </summary>
        [DispId(5)]
        Selection Selection
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(5)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(7)]
        RecentFiles RecentFiles
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(7)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// Dialogs returns the built-in dialog collection; the only dialog id declared in
        /// WdWordDialog is 97.
        /// </summary>
        [DispId(19)]
        Dialogs Dialogs
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(19)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        /// <summary>
        /// ActivePrinter is read and written as a BSTR string holding the printer's name.
        /// </summary>
        [DispId(66)]
        string ActivePrinter
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(66)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            [DispId(66)]
            set;
        }

        /// <summary>
        /// Run calls the macro named by MacroName with up to 30 optional ref VARIANT arguments. C#
        /// lets callers omit the unused ones, which are then sent as Type.Missing. The arguments
        /// are positional, so passing three values fills varg1 to varg3 unless they are named. The
        /// macro's return value comes back as an object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(445)]
        object Run([In][MarshalAs(UnmanagedType.BStr)] string MacroName, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg1, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg2, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg3, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg4, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg5, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg6, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg7, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg8, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg9, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg10, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg11, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg12, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg13, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg14, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg15, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg16, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg17, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg18, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg19, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg20, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg21, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg22, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg23, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg24, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg25, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg26, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg27, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg28, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg29, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object varg30);
    }
}
