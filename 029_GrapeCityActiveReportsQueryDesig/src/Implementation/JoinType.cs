/*
 * Five SQL join kinds; the default value is Inner.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation
{
    internal enum JoinType
    {
        Inner,
        Left,
        Right,
        Full,
        Cross,
    }
}
