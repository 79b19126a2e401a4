/*
 * Button flags with one bit each, so they combine by OR: Yes | No is 6.
 */
using System;

namespace garveLin.Net.Tools.TaskDialog
{
    [Flags]
    public enum TaskDialogCommonButtons
    {
        None   = 0,
        Ok     = 1,
        Yes    = 2,
        No     = 4,
        Cancel = 8,
        Retry  = 16,
        Close  = 32
    }
}
