/*
 * A parser action, shift or reduce, with values 0 and 1.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Parser.SpecialActionsHints
{
    internal enum PreferredActionType
    {
        Shift,
        Reduce,
    }
}
