/*
 * Print range choices, numbered 0 to 2 by declaration order.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdPrintRange
    {
        wdPrintAllPages,
        wdPrintOddPages,
        wdPrintEvenPages
    }
}
