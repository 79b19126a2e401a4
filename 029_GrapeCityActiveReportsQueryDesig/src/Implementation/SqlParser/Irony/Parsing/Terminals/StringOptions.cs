namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals
{
    using System;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    //Specific options for QuotedValueTerminal
    [Flags]
    internal enum StringOptions : short
    {
        None = 0,
        IsChar = 0x01, //char literal, single-quoted in C#
        AllowsDoubledQuote = 0x02,  //Accept doubled end-quote symbol  as an embedded quote symbol: 'Child''s toy'
        AllowsLineBreak = 0x04, //allow line break char inside
        IsTemplate = 0x08,
        /// <summary>
        /// NoEscapes is its own bit, not the absence of the escape bits, so both can be set at
        /// once.
        /// </summary>
        NoEscapes = 0x10,
        AllowsUEscapes = 0x20,   //Accept \uXXXX- style unicode escapes  (such as \u0032)
        AllowsXEscapes = 0x40,   //Accept  \xXXX - style hex escapes  (such as \x5A)
        AllowsOctalEscapes = 0x80,   //Accept octal escapes (such as \38)
        /// <summary>
        /// AllowsAllEscapes is 0xE0, the three escape bits combined; it fits within the short
        /// backing type.
        /// </summary>
        AllowsAllEscapes = AllowsUEscapes | AllowsXEscapes | AllowsOctalEscapes
    }
}
