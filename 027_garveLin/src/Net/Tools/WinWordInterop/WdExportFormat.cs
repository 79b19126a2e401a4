/*
 * PDF and XPS export formats, 17 and 18, matching WdSaveFormat's values.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdExportFormat
    {
        wdExportFormatPDF = 17,
        wdExportFormatXPS = 18
    }
}
