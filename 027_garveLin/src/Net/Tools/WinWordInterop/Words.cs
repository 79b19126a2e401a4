/*
 * Declares Word's COM collection of words, enumerable and exposing its first word as a Range.
 */
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// Deriving from IEnumerable makes foreach work, because the runtime maps GetEnumerator onto
    /// the collection's COM enumerator.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("0002095C-0000-0000-C000-000000000046")]
    [TypeLibType(4288)]
    public interface Words : IEnumerable
    {
        [DispId(3)]
        Range First
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
