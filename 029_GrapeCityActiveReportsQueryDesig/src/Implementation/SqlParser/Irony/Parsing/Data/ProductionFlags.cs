/*
 * HasTerminals, IsError and IsEmpty are separate bits that combine freely; None has none set.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Data
{
    using System;

    [Flags]
    internal enum ProductionFlags
    {
        None = 0,
        HasTerminals = 0x02,
        IsError = 0x04,
        IsEmpty = 0x08,
    }
}
