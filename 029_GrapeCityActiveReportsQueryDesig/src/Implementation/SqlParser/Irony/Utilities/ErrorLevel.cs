/*
 * Message severity valued in order: Info 0, Warning 1, Error 2.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing;

    internal enum ErrorLevel
    {
        Info,
        Warning,
        Error,
    }
}
