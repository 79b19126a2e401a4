/*
 * Declares a late-bound COM interface over a text form field's input settings: its owning
 * application, creator, parent, validity, default text, format and width. It also has methods to
 * clear the field and to change its type. Calls go through IDispatch by DispId, and EditType takes
 * the field type as a WdTextFormFieldType with its other arguments as optional VARIANTs.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    [ComImport]
    [Guid("00020927-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(4288)]
    public interface TextInput
    {
        /// <summary>
        /// Application returns the _Application interface, so a caller holding a form field can
        /// reach Documents, Selection and Run.
        /// </summary>
        [DispId(1000)]
        _Application Application
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1000)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(1001)]
        int Creator
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1001)]
            get;
        }

        /// <summary>
        /// Parent is marshalled as a raw IDispatch typed object, so the caller must cast it or use
        /// late binding to reach its members.
        /// </summary>
        [DispId(1002)]
        object Parent
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1002)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }

        /// <summary>
        /// Valid takes DispId 0, the COM default-value id.
        /// </summary>
        [DispId(0)]
        bool Valid
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(0)]
            get;
        }

        [DispId(1)]
        string Default
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        [DispId(3)]
        string Format
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(4)]
        int Width
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(4)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(4)]
            [param: In]
            set;
        }

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(101)]
        void Clear();

        /// <summary>
        /// Default, Format and Enabled are optional ref VARIANTs; on this ComImport interface C#
        /// lets callers omit them or drop ref, and the compiler then passes Type.Missing.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(102)]
        void EditType([In] WdTextFormFieldType Type, [Optional][MarshalAs(UnmanagedType.Struct)][In] ref object Default, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object Format, [Optional][In][MarshalAs(UnmanagedType.Struct)] ref object Enabled);
    }
}
