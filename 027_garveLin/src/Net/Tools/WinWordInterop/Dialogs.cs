using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// The built-in dialogs, reached by WdWordDialog.
    /// </summary>
    [ComImport]
    [Guid("0002089F-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface Dialogs
    {
        [DispId(0)]
        object Item(WdWordDialog Index);
    }
}
