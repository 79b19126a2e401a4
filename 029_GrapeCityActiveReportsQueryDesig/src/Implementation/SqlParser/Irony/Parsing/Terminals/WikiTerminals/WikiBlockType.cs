/*
 * Seven block kinds, valued 0 to 6 in declaration order.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Implementation.SqlParser.Irony.Parsing.Terminals.WikiTerminals
{
    /// <summary>Types of blocks in Wiki notation</summary>
    internal enum WikiBlockType
    {
        EscapedText,
        CodeBlock,
        Anchor,
        LinkToAnchor,
        Url,
        FileLink,
        Image
    }
}
