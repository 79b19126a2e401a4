/*
 * Grammar problem severity, rising from NoError (0) to InternalError (5).
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar
{
    internal enum GrammarErrorLevel
    {
        NoError,
        Info,
        Warning,
        Conflict,
        Error,
        InternalError
    }
}
