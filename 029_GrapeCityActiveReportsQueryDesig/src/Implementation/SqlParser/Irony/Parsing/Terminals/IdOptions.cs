/*
 * Identifier options stored in a short. All bits are distinct except CanStartWithEscape, which
 * overlaps AllowsEscapes.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals
{
    using System;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    //Identifier options
    [Flags]
    internal enum IdOptions : short
    {
        None = 0,
        AllowsEscapes = 0x01,
        /// <summary>
        /// 0x03 contains the 0x01 AllowsEscapes bit, so setting this also sets AllowsEscapes.
        /// </summary>
        CanStartWithEscape = 0x03,
        IsNotKeyword = 0x10,
        NameIncludesPrefix = 0x20,
    }
}
