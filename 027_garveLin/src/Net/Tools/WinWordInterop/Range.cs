/*
 * Late-bound COM dispatch view of a document range that exposes its text and the form fields
 * inside it.
 */
using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// A continuous part of a document.
    /// </summary>
    [ComImport]
    [Guid("0002095E-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface Range
    {
        [DispId(0)]
        string Text { get; set; }

        /// <summary>
        /// Uses the same dispatch ID as _Document.FormFields.
        /// </summary>
        [DispId(65)]
        FormFields FormFields { get; }
    }
}
