/*
 * Progress bar states numbered from one: Normal 1, Error 2, Paused 3.
 */
namespace garveLin.Net.Tools.TaskDialog
{
    public enum ProgressBarState
    {
        Normal = 1,
        Error,
        Paused
    }
}
