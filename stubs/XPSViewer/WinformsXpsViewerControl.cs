// Stand-in for the XPS viewer control (no package): WPF's DocumentViewer shows the document.
// WPF does not run under Mono; there the control stays empty.
using System.Drawing;
using System.IO;
using System.IO.Packaging;
using System.Printing;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using System.Windows.Xps.Packaging;

namespace XPSViewer
{
    public class WinformsXpsViewerControl : UserControl
    {
        private readonly ElementHost host = new ElementHost { Dock = DockStyle.Fill };
        private readonly System.Windows.Controls.DocumentViewer viewer = new System.Windows.Controls.DocumentViewer();
        private XpsDocument document;

        public WinformsXpsViewerControl()
        {
            host.Child = viewer;
            Controls.Add(host);
        }

        public void ShowDocument(string fileName) => Show(new XpsDocument(fileName, FileAccess.Read));

        /// <summary>
        /// A package read from a stream is registered under its own pack URI, as WPF looks it up there.
        /// </summary>
        public void ShowDocument(Stream stream)
        {
            var uri = new System.Uri("pack://xps" + System.Guid.NewGuid().ToString("N") + ".xps");
            PackageStore.AddPackage(uri, Package.Open(stream));
            Show(new XpsDocument(PackageStore.GetPackage(uri), CompressionOption.NotCompressed, uri.AbsoluteUri));
        }

        private void Show(XpsDocument xps)
        {
            document?.Close();
            document = xps;
            viewer.Document = xps.GetFixedDocumentSequence();
        }

        /// <summary>
        /// Prints the XPS file on the named printer. The stand-in prints the pages as they are: it
        /// draws no barcode onto them.
        /// </summary>
        public void PrintDocumentWithBarcode(string printerName, string fileName, Image barcode, Point position, Size size)
        {
            using (var xps = new XpsDocument(fileName, FileAccess.Read))
            using (var queue = new LocalPrintServer().GetPrintQueue(printerName))
                PrintQueue.CreateXpsDocumentWriter(queue).Write(xps.GetFixedDocumentSequence());
        }

        protected override void Dispose(bool disposing)
        {
            document?.Close();
            base.Dispose(disposing);
        }
    }
}
