/*
 * Delegate form of IParseNodeInitializer.Init, taking a ParseContext and a ParseNode.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Runtime.CompilerServices;
    using System.Runtime.Versioning;

    internal delegate void ParseNodeInitHandler(ParseContext context, ParseNode parseNode);
}
