/*
 * Bookmark choices for export, valued 0, 1 and 2 by position.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdExportCreateBookmarks
    {
        wdExportCreateNoBookmarks,
        wdExportCreateHeadingBookmarks,
        wdExportCreateWordBookmarks
    }
}
