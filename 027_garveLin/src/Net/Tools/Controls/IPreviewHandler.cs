/*
 * Imports the shell preview handler interface by vtable slot, so member order must not change. A
 * host gives it a parent window and area with SetWindow, renders with DoPreview, resizes with
 * SetRect and releases with Unload.
 */
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace garveLin.Net.Tools.Controls
{
    // ReSharper disable InconsistentNaming

    [ComImport]
    [Guid("8895b1c6-b41f-4c1c-a562-0d564250836f")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IPreviewHandler
    {
        void SetWindow(nint hwnd, ref Rectangle rect);
        void SetRect(ref Rectangle rect);
        void DoPreview();
        void Unload();
        void SetFocus();
        void QueryFocus(out nint phwnd);

        /// <summary>
        /// PreserveSig hands back the raw status instead of throwing, so the caller compares the
        /// value itself.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        uint TranslateAccelerator(ref Message pmsg);
    }

    // ReSharper restore InconsistentNaming
}
