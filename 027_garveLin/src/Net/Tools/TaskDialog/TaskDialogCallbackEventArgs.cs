using System;

namespace garveLin.Net.Tools.TaskDialog
{
    /// <summary>
    /// A task dialog notification as the dialog's callback receives it.
    /// </summary>
    public class TaskDialogCallbackEventArgs : EventArgs
    {
    }
}
