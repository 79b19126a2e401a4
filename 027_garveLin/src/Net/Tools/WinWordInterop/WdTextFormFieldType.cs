/*
 * Text form field types 0 to 5, passed as EditType's first argument.
 */
namespace garveLin.Net.Tools.WinWordInterop
{
    public enum WdTextFormFieldType
    {
        wdRegularText = 0,
        wdNumberText = 1,
        wdDateText = 2,
        wdCurrentDateText = 3,
        wdCurrentTimeText = 4,
        wdCalculationText = 5
    }
}
