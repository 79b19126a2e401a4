/*
 * Operator associativity: left, right or neutral, valued 0 to 2.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar
{
    // Associativity of operators
    internal enum Associativity
    {
        Left,
        Right,
        Neutral
    }
}
