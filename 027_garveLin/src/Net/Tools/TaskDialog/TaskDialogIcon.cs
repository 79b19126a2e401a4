namespace garveLin.Net.Tools.TaskDialog
{
    /// <summary>
    /// These are 16-bit values counting down from 0xFFFF, with None equal to zero.
    /// </summary>
    public enum TaskDialogIcon : uint
    {
        None        = 0,
        Warning     = 0xFFFF,
        Error       = 0xFFFE,
        Information = 0xFFFD,
        Shield      = 0xFFFC,
        // the system's question icon, by its resource id (IDI_QUESTION)
        Question    = 0x7F02
    }
}
