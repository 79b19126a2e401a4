/*
 * Bit flags for free-text terminals; each option is its own bit, and None sets none.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals
{
    using System;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    [Flags]
    internal enum FreeTextOptions
    {
        None = 0,
        ConsumeTerminator = 0x01,
        IncludeTerminator = 0x02,
        AllowEof = 0x04,
        AllowEmpty = 0x08
    }

}
