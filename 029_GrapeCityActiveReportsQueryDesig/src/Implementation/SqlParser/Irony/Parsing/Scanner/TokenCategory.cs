namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Scanner
{
    /// <summary>
    /// Content is zero, so an unclassified token counts as Content. An Error category does not by
    /// itself reject the token.
    /// </summary>
    internal enum TokenCategory
    {
        Content,   // Identifiers, string, numbers, any content-carrying elements
        Outline,   // Block delimiters/braces - tell idents about their nesting depth
        Comment,   // comments - may be multi-line
        Directive, // language directive - for ex: Option OnError, $-directives in VB; directives starting with # in JScript
        Error      // might be error or not (for ex. string can be unclosed to the end of line - it is an error unless VB, in which it is fine)
    }
}
