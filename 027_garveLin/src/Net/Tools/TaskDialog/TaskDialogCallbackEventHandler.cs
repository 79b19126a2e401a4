/*
 * Delegate type for task dialog callback notifications, carrying the sender and the event data.
 */
namespace garveLin.Net.Tools.TaskDialog
{
    public delegate void TaskDialogCallbackEventHandler(object sender, TaskDialogCallbackEventArgs e);
}
