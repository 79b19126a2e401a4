using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// One entry of the recent file list.
    /// </summary>
    [ComImport]
    [Guid("00020880-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface RecentFile
    {
        [DispId(0)]
        string Name { get; }

        [DispId(4)]
        string Path { get; }

        [DispId(11)]
        void Delete();
    }
}
