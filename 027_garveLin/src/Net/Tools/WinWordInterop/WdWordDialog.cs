/*
 * Holds a single Word dialog id, wdDialogFilePrintSetup, valued 97.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdWordDialog
    {
        wdDialogFilePrintSetup = 97
    }
}
