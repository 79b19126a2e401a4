namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Parser
{
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Data;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Utilities;

    using Location = GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.SourceLocation;

    /// <summary>Parse result status</summary>
    internal enum ParseTreeStatus
    {
        /// <summary>
        /// Parsing is zero, so a default-initialized status reads as still parsing. Partial means
        /// the input is incomplete, while Error means complete input that is wrong.
        /// </summary>
        Parsing,
        Partial, // (paired, not source complete), partial result, open block like string literal/comment or unclosed braces
        Parsed,  // success parse tree
        Error,   // complete input text, but errors in syntax or characters
    }
}
