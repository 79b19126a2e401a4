/*
 * Export optimisation choices: print is 0 and on-screen is 1, by position.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdExportOptimizeFor
    {
        wdExportOptimizeForPrint,
        wdExportOptimizeForOnScreen
    }
}
