namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner
{
    using System;
    using GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.TextEditor;

    // Terminal colors - use when overriding default terminal colors (e.g. terminal.AdjustColor(TokenColor.Keyword);)
    internal enum TokenColor
    {
        /// <summary>
        /// Text is zero, so a default-initialized color value means plain text.
        /// </summary>
        Text,
        Keyword,
        Comment,
        Identifier,
        String,
        Number
    }
}
