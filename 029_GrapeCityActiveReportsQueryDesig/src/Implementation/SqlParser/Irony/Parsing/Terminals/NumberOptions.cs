namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals
{
    using System;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    [Flags]
    internal enum NumberOptions
    {
        None = 0,
        /// <summary>
        /// Default equals None, so a default number terminal enables none of these options.
        /// </summary>
        Default = 0,
        /// <summary>
        /// Behavior bits run from 0x01 to 0x40, and the radix formats start at 0x100, so the two
        /// groups never overlap.
        /// </summary>
        AllowStartEndDot = 0x01,
        IntOnly = 0x02,
        NoDotAfterInt = 0x04,
        AllowSign = 0x08,
        DisableQuickParse = 0x10,
        AllowLetterAfter = 0x20,//do not report error if a letter follows number
        AllowUnderscore = 0x40,//allow underscore between digits

        //default octal, hex, and binary formats (as in Python and C#)
        Binary = 0x0100, //0b1100 - binary format, Python, C#7
        Octal = 0x0200,  //0o777, 0777 - Python - third char specifies Octal; C/C#/Java/JS - second zero means Octal
        Hex = 0x0400,    //0xFF
    }
}
