namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar
{
    using System.Reflection;

    /// <summary>
    /// Normal is zero, so a term is reported normally unless it is set otherwise.
    /// </summary>
    internal enum TermReportGroupType
    {
        Normal,
        DoNotReport, //Do not report when used in syntax error messages
        Operator, //Report as operator, e.g. in "Missing operator" error
    }
}
