/*
 * Three relation kinds, query, table or join; Query is default.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    internal enum RelationType
    {
        Query,
        Table,
        Join,
    }
}
