using System.Runtime.InteropServices;

namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// One open document, as the hosting control and the exports reach it.
    /// </summary>
    [ComImport]
    [Guid("0002096B-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _Document
    {
        [DispId(1000)]
        _Application Application { get; }

        [DispId(1500)]
        object Shapes { get; }

        [DispId(65)]
        FormFields FormFields { get; }

        /// <summary>
        /// Writes the document as PDF or XPS to OutputFileName; the arguments follow Word's order.
        /// </summary>
        [DispId(568)]
        void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat, bool OpenAfterExport, WdExportOptimizeFor OptimizeFor, WdExportRange Range, int From, int To, WdExportItem Item, bool IncludeDocProps, bool KeepIRM, WdExportCreateBookmarks CreateBookmarks, bool DocStructureTags, bool BitmapMissingFonts, bool UseISO19005_1, [Optional] ref object FixedFormatExtClassPtr);
    }
}
