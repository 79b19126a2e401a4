using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// Most recently used files; index 1 is the newest.
    /// </summary>
    [ComImport]
    [Guid("00020889-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface RecentFiles
    {
        [DispId(2)]
        int Count { get; }

        [DispId(0)]
        RecentFile this[int Index] { get; }
    }
}
