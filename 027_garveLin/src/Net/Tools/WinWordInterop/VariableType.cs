/*
 * Late-bound COM dispatch view of one document variable; its string Value is read and written
 * through dispatch ID 0.
 */
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// A document variable.
    /// </summary>
    [ComImport]
    [Guid("00020914-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface VariableType
    {
        [DispId(0)]
        string Value { get; set; }
    }
}
