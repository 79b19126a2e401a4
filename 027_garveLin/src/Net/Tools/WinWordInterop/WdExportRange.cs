/*
 * Export range choices, numbered 0 to 3 by declaration order.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdExportRange
    {
        wdExportAllDocument,
        wdExportSelection,
        wdExportCurrentPage,
        wdExportFromTo
    }
}
