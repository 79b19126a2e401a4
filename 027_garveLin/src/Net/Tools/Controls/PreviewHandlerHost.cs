/*
 * Hosts a shell preview handler inside a WinForms control. A file suffix is resolved through the
 * registry to the handler's class ID. Open creates that COM class, feeds it the document through a
 * read-only IStream adapter and binds it to this control's window, and OnResize keeps the
 * handler's rectangle in step. At most one handler is held in previewHandler; it is unloaded and
 * released before the next Open and on Dispose.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;
using Microsoft.Win32;

namespace garveLin.Net.Tools.Controls
{
    /// <summary>
    /// Shows a document through the shell preview handler registered for its file type.
    /// </summary>
    public class PreviewHandlerHost : UserControl
    {
        /// <summary>
        /// This is the ShellEx subkey whose default value holds the handler's class ID as a string.
        /// </summary>
        private const string PreviewHandlerShellEx = "ShellEx\\{8895b1c6-b41f-4c1c-a562-0d564250836f}";
        private IPreviewHandler previewHandler;

        [ComImport]
        [Guid("b824b49d-22ac-4161-ac8a-9916e8fa3f7f")]
        [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        private interface IInitializeWithStream
        {
            void Initialize(IStream pstream, uint grfMode);
        }

        /// <summary>
        /// The preview handler registered for the suffix (".rtf"), directly or through its ProgID;
        /// Guid.Empty when there is none.
        /// </summary>
        public static Guid GetPreviewHandlerGUIDForSuffix(string suffix)
        {
            using (var key = Registry.ClassesRoot.OpenSubKey(suffix))
            {
                // A handler under the suffix key wins; otherwise the suffix key's default value is
                // taken as a ProgID and that key is searched. When the suffix key is missing, key
                // is null and both lookups yield null.
                var handler = ReadHandler(key) ?? ReadHandler(key?.GetValue(null) is string progId ? Registry.ClassesRoot.OpenSubKey(progId) : null);
                // A registry value that is not a GUID string makes new Guid throw FormatException.
                return handler != null ? new Guid(handler) : Guid.Empty;
            }
        }

        private static string ReadHandler(RegistryKey key)
        {
            using (var shellEx = key?.OpenSubKey(PreviewHandlerShellEx))
                return shellEx?.GetValue(null) as string;
        }

        /// <summary>
        /// Loads the stream into a new instance of the handler and shows it in this control.
        /// Returns false when no handler is given.
        /// </summary>
        public bool Open(Stream stream, Guid previewHandlerGuid)
        {
            // The old handler is unloaded first, so even a call with Guid.Empty leaves the control
            // empty.
            UnloadPreviewHandler();
            if (previewHandlerGuid == Guid.Empty)
                return false;
            var handler = Activator.CreateInstance(Type.GetTypeFromCLSID(previewHandlerGuid, true));
            ((IInitializeWithStream)handler).Initialize(new ComStream(stream), 0);
            previewHandler = (IPreviewHandler)handler;
            var rect = ClientRectangle;
            // Reading Handle creates the control's window if it does not exist yet.
            previewHandler.SetWindow(Handle, ref rect);
            previewHandler.DoPreview();
            return true;
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            var rect = ClientRectangle;
            // Before the first successful Open there is no handler, so nothing is sent.
            previewHandler?.SetRect(ref rect);
        }

        private void UnloadPreviewHandler()
        {
            if (previewHandler == null)
                return;
            previewHandler.Unload();
            // This releases every runtime-callable-wrapper reference at once, so the handler's COM
            // object is let go now rather than at finalization.
            Marshal.FinalReleaseComObject(previewHandler);
            previewHandler = null;
        }

        protected override void Dispose(bool disposing)
        {
            UnloadPreviewHandler();
            base.Dispose(disposing);
        }

        /// <summary>
        /// A read-only COM view of a .NET stream, as preview handlers take it.
        /// </summary>
        private class ComStream : IStream
        {
            private readonly Stream stream;

            public ComStream(Stream stream)
            {
                this.stream = stream;
            }

            public void Read(byte[] pv, int cb, IntPtr pcbRead)
            {
                var read = stream.Read(pv, 0, cb);
                if (pcbRead != IntPtr.Zero)
                    Marshal.WriteInt32(pcbRead, read);
            }

            public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
            {
                // The COM seek origins 0, 1 and 2 line up with SeekOrigin Begin, Current and End,
                // so the cast maps them directly.
                var position = stream.Seek(dlibMove, (SeekOrigin)dwOrigin);
                if (plibNewPosition != IntPtr.Zero)
                    Marshal.WriteInt64(plibNewPosition, position);
            }

            public void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, int grfStatFlag)
                => pstatstg = new System.Runtime.InteropServices.ComTypes.STATSTG { type = 2, cbSize = stream.Length };

            public void Write(byte[] pv, int cb, IntPtr pcbWritten) => throw new NotSupportedException();
            public void SetSize(long libNewSize) => throw new NotSupportedException();
            public void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten) => throw new NotSupportedException();
            public void Commit(int grfCommitFlags) { }
            public void Revert() { }
            public void LockRegion(long libOffset, long cb, int dwLockType) { }
            public void UnlockRegion(long libOffset, long cb, int dwLockType) { }
            public void Clone(out IStream ppstm) => throw new NotSupportedException();
        }
    }
}
