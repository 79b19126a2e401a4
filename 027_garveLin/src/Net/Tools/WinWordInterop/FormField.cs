using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// One form field; text input fields carry their formula in StatusText.
    /// </summary>
    [ComImport]
    [Guid("00020928-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface FormField
    {
        [DispId(0)]
        WdFieldType Type { get; }

        [DispId(6)]
        string Name { get; set; }

        [DispId(9)]
        string StatusText { get; set; }

        [DispId(14)]
        string Result { get; set; }

        [DispId(15)]
        TextInput TextInput { get; }

        [DispId(102)]
        void Delete();
    }
}
