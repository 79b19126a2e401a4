/*
 * Four kinds of collection change; Add is the default value.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    internal enum NotifyCollectionChangedAction
    {
        Add,
        Remove,
        Replace,
        Reset,
    }
}
