namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Grammar
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing;
    using System;

    /// <summary>Options to control the list creating behavior</summary>
    [Flags]
    internal enum TermListOptions
    {
        None = 0,
        AllowEmpty = 0x01,
        AllowTrailingDelimiter = 0x02,
        AddPreferShiftHint = 0x04,

        PlusList = 0x04, //list required at least one element
        /// <summary>
        /// StarList is 0x05: the PlusList bit plus AllowEmpty, so a list with zero elements is
        /// accepted.
        /// </summary>
        StarList = PlusList | AllowEmpty, //list element is optional
    }
}
