/*
 * Declares a late-bound COM interface over Word's text selection, giving access to its text,
 * formatted range, start and end positions, style, words, form fields, bookmark ids and story
 * length. Every member carries a DispId. Because the interface is IDispatch-only, the runtime
 * routes each call through IDispatch::Invoke by that id rather than by declaration order. Strings
 * cross as BSTRs, objects such as Range, Words and FormFields as COM interface pointers, and Style
 * as a VARIANT.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Reflection;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// DispId 0 is the COM default-value id, and DefaultMember names Text as the .NET default
    /// member, so both late-bound COM clients and reflection's default-member lookup resolve to
    /// Text.
    /// </summary>
    [ComImport]
    [DefaultMember("Text")]
    [Guid("00020975-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [TypeLibType(4288)]
    public interface Selection
    {
        [DispId(0)]
        string Text
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(0)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(0)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        /// <summary>
        /// Unlike Text, this property moves a Range interface pointer in both directions rather
        /// than a string.
        /// </summary>
        [DispId(2)]
        Range FormattedText
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(2)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(2)]
            [param: In]
            [param: MarshalAs(UnmanagedType.Interface)]
            set;
        }

        /// <summary>
        /// Start and End are read and written as plain 32-bit ints and mark the two edges of the
        /// selection.
        /// </summary>
        [DispId(3)]
        int Start
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            [param: In]
            set;
        }

        [DispId(4)]
        int End
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(4)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(4)]
            [param: In]
            set;
        }

        /// <summary>
        /// Each parameterless void member only holds its DispId; since dispatch is by id, none of
        /// them shifts the ids of the real members around it.
        /// </summary>
        [DispId(5)]
        void DummyFunction5();

        [DispId(6)]
        void DummyFunction6();

        [DispId(7)]
        void DummyFunction7();

        /// <summary>
        /// Style is typed object and marshalled as a VARIANT (UnmanagedType.Struct), so it can
        /// carry whatever value type a VARIANT can hold, in either direction.
        /// </summary>
        [DispId(8)]
        object Style
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(8)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(8)]
            [param: In]
            [param: MarshalAs(UnmanagedType.Struct)]
            set;
        }

        [DispId(50)]
        void DummyFunction50();

        /// <summary>
        /// Words is read-only and returns the Words collection, which can be walked with foreach.
        /// </summary>
        [DispId(51)]
        Words Words
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(51)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(52)]
        void DummyFunction0x34();

        [DispId(53)]
        void DummyFunction0x35();

        [DispId(54)]
        void DummyFunction0x36();

        [DispId(55)]
        void DummyFunction0x37();

        [DispId(56)]
        void DummyFunction0x38();

        [DispId(57)]
        void DummyFunction0x39();

        [DispId(58)]
        void DummyFunction0x3a();

        [DispId(59)]
        void DummyFunction0x3b();

        /// <summary>
        /// DispId 1100 sits out of numeric order among the low ids; with id-based dispatch its
        /// place in the file has no effect.
        /// </summary>
        [DispId(1100)]
        void DummyFunction0x44c();

        [DispId(61)]
        void DummyFunction0x3d();

        [DispId(64)]
        void DummyFunction0x40();

        [DispId(65)]
        FormFields FormFields
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(65)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(66)]
        void DummyFunction0x42();

        [DispId(1102)]
        void DummyFunction0x44e();

        [DispId(1101)]
        void DummyFunction0x44d();

        [DispId(75)]
        void DummyFunction0x4b();

        [DispId(152)]
        int StoryLength
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(152)]
            get;
        }

        [DispId(153)]
        void DummyFunction0x99();

        [DispId(154)]
        void DummyFunction0x9a();

        [DispId(155)]
        void DummyFunction0x9b();

        [DispId(156)]
        void DummyFunction0x9c();

        [DispId(302)]
        void DummyFunction0x12e();

        [DispId(303)]
        void DummyFunction0x12f();

        [DispId(306)]
        void DummyFunction0x132();

        /// <summary>
        /// The getter's boolean comes back through IDispatch and is converted to a .NET bool.
        /// </summary>
        [DispId(307)]
        bool IsEndOfRowMark
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(307)]
            get;
        }

        /// <summary>
        /// BookmarkID and PreviousBookmarkID are read-only ints with no setters.
        /// </summary>
        [DispId(308)]
        int BookmarkID
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(308)]
            get;
        }

        [DispId(309)]
        int PreviousBookmarkID
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(309)]
            get;
        }

        [DispId(262)]
        void DummyFunction0x106();

        [DispId(400)]
        Range Range
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(400)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
