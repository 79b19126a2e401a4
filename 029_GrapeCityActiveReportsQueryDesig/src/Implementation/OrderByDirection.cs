/*
 * Sort direction; None, value 0, is the default when unset.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    internal enum OrderByDirection
    {
        None,
        Ascending,
        Descending,
    }
}
