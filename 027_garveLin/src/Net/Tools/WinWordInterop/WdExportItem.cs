/*
 * Export item choices: document content is 0, document with markup 7.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdExportItem
    {
        wdExportDocumentContent,
        wdExportDocumentWithMarkup = 7
    }
}
