/*
 * Three independent bits that combine freely, for example ProduceIndents | CheckBraces equals
 * 0x03; None sets none.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.TokenFilters
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar;
    using System;

    // Options for OutlineTokenFilter
    [Flags]
    internal enum OutlineOptions
    {
        None = 0,
        ProduceIndents = 0x01,
        CheckBraces = 0x02,
        CheckOperator = 0x04
    }
}
