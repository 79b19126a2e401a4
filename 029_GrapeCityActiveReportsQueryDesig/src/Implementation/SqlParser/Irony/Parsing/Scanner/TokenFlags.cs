namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals;

    /// <summary>
    /// Not marked [Flags], though its single value is written as a bit mask.
    /// </summary>
    internal enum TokenFlags
    {
        IsIncomplete = 0x01, //not completed token, such as open paren without closing (yet)
    }
}
