/*
 * Hosts an in-place Word document in a WinForms control and acts as its OLE in-place frame. A
 * docked WordHostingControl does the document work. This class turns byte arrays into temporary
 * files for loading and saving, and forwards printing, PDF export and form-field calls. The frame
 * answers the in-place frame interface with its own window and size, and ignores border, menu and
 * status requests.
 */
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using garveLin.Net.Tools.COMInterfaces;
using WIN32Interfaces;

namespace garveLin.Net.Tools.WinWordHosting
{
    /// <summary>
    /// The in-place frame around a hosted Word document: it fills itself with a WordHostingControl
    /// and hands the editor's calls on to it.
    /// </summary>
    public class WordHostingAppFrame : UserControl, IOleInPlaceFrame
    {
        private readonly WordHostingControl wordHost = new WordHostingControl();
        /// <summary>
        /// This count is changed only through Interlocked, so lock and unlock calls from different
        /// threads are not lost.
        /// </summary>
        private int topLevelParentFormActivatedLocks;

        public WordHostingAppFrame()
        {
            wordHost.Dock = DockStyle.Fill;
            wordHost.SetParent(this);
            Controls.Add(wordHost);
        }

        /// <summary>
        /// Counts nested locks while the document is activated or resized; returns the new count.
        /// </summary>
        internal int _LockTopLevelParentFormActivated() => Interlocked.Increment(ref topLevelParentFormActivatedLocks);

        internal void _UnlockTopLevelParentFormActivated() => Interlocked.Decrement(ref topLevelParentFormActivatedLocks);

        public bool LoadDocument(string fileName, bool showDocumentWindow)
        {
            // The host is prepared for reuse before every open.
            wordHost.PrepareForReuse();
            return wordHost.OpenWordDoc(fileName, showDocumentWindow);
        }

        /// <summary>
        /// Opens the bytes as a document of the given file type (for example "rtf" or "docx").
        /// </summary>
        public bool LoadDocType(byte[] document, string fileType, bool showDocumentWindow)
        {
            // The random temporary name ends in the given type, so "rtf" yields a name like
            // abc12345.xyz.rtf, and the document is opened from that file.
            string fileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + "." + fileType);
            File.WriteAllBytes(fileName, document);
            return LoadDocument(fileName, showDocumentWindow);
        }

        /// <summary>
        /// Saves the hosted document and returns its bytes; closeDocument then releases it.
        /// </summary>
        public bool Save(ref byte[] document, bool closeDocument)
        {
            // The document is always saved as .docx, whatever type was loaded.
            string fileName = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".docx");
            bool saved = wordHost.SaveAs(fileName);
            if (saved)
            {
                // The temporary file is read and deleted only after a successful save; on failure,
                // document keeps the value it came in with.
                document = File.ReadAllBytes(fileName);
                File.Delete(fileName);
            }
            // The document is released even when the save failed.
            if (closeDocument)
                wordHost.PrepareForReuse();
            return saved;
        }

        public void PrepareForReuse() => wordHost.PrepareForReuse();

        public void Print(string printerName, bool duplex, bool color, int firstPages) => wordHost.Print(printerName, duplex, color, firstPages);

        public byte[] CreatePdf() => wordHost.CreatePdf();

        public WinWord2007DocumentField GetSelectedField() => wordHost.GetSelectedField();

        /// <summary>
        /// DefaultText wins, and Text is used only when DefaultText is null, so an empty default is
        /// kept.
        /// </summary>
        public void InsertField(WinWord2007DocumentFieldDescription field) => wordHost.InsertField(field.Name, field.DefaultText ?? field.Text, field.Formula);

        public void UpdateCurrentField(WinWord2007DocumentFieldDescription field) => wordHost.UpdateCurrentField(field.Name, field.DefaultText ?? field.Text, field.Formula);

        public void InsertQRBarcodePlaceholderImage() => wordHost.InsertQRBarcodePlaceholderImage();

        protected override void Dispose(bool disposing)
        {
            // The document window is closed only on an explicit Dispose, not from the finalizer.
            if (disposing)
                wordHost.CloseDocWindow();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Reading Handle creates the window if needed.
        /// </summary>
        public void GetWindow(out IntPtr phwnd) => phwnd = Handle;

        public int ContextSensitiveHelp(int fEnterMode) => -2147467263;

        public void GetBorder(ref RECT lprectBorder)
        {
            // Only right and bottom are filled; left and top keep what the caller passed.
            lprectBorder.right = Width;
            lprectBorder.bottom = Height;
        }

        /// <summary>
        /// Border space, active object, menu, status text and modeless requests are all accepted
        /// and ignored.
        /// </summary>
        public void RequestBorderSpace(ref RECT pborderwidths)
        {
        }

        public void SetBorderSpace(ref RECT pborderwidths)
        {
        }

        public void SetActiveObject(object activatedObject, string pszObjName)
        {
        }

        public void InsertMenus(IntPtr hmenuShared, ref OLEMENUGROUPWIDTHS lpMenuWidths)
        {
        }

        public void SetMenu(IntPtr hmenuShared, IntPtr HOLEMENU, IntPtr hwndActiveObject)
        {
        }

        public void RemoveMenus(IntPtr hmenuShared)
        {
        }

        public void SetStatusText(string pszStatusText)
        {
        }

        public void EnableModeless(int fEnable)
        {
        }

        public int TranslateAccelerator(ref MSG lpmsg, ushort wID) => 1;
    }
}
