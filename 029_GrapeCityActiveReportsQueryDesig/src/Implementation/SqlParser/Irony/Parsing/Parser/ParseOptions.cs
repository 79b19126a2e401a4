/*
 * Bit flags that switch parser features. Reserved and AnalyzeCode use distinct bits (1 and 16), so
 * both can be set at once and tested separately with a bitwise AND or HasFlag.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Parser
{
    using System;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Parser;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.TokenFilters;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    //Various options enabling/disabling certain features.
    [Flags]
    internal enum ParseOptions
    {
        Reserved = 1,
        AnalyzeCode = 16,  //produce code analysis info, using AnalyzeNode methods
    }
}
