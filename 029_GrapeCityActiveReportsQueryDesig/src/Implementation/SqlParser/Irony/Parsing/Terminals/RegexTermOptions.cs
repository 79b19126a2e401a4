using System;

namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals
{
    [Flags]
    internal enum RegexTermOptions
    {
        None = 0,
        AllowLetterAfter = 0x01, //if option is not set then reject match if next char is a letter or _
        CreateRegExObject = 0x02, //create [.NET] RegEx object and assign it to [.NET] RegexPattern property
        UniqueSwitches = 0x04, //reject match with duplicate switches

        /// <summary>
        /// Default is 0x06. AllowLetterAfter is off, so a letter or _ right after a match rejects
        /// it.
        /// </summary>
        Default = CreateRegExObject | UniqueSwitches,
    }
}
