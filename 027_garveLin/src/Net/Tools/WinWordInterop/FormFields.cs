using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// The form fields of a document, range or selection; items are 1-based.
    /// </summary>
    [ComImport]
    [Guid("00020929-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface FormFields
    {
        [DispId(1)]
        int Count { get; }

        [DispId(0)]
        FormField GetItem([In] ref object Index);

        [DispId(4)]
        FormField Add(Range Range, WdFieldType Type);
    }
}
