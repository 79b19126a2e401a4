using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// Open documents of the application; Open is called late-bound, so no member is declared.
    /// </summary>
    [ComImport]
    [Guid("0002096C-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface Documents
    {
    }
}
