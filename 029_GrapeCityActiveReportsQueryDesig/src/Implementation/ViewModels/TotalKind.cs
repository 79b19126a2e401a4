namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.ViewModels
{
    using System.Linq;

    // SQL query totals kind.
    internal enum TotalKind
    {
        /// <summary>
        /// Expression is zero, so a default total kind means no aggregation.
        /// </summary>
        Expression, // No totals.
        GroupBy,
        Where,
        Count,
        Avg,
        Sum,
        Min,
        Max,
        StDev,
        Var,
    }
}
