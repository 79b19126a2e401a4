/*
 * Callback taking a ParseState and a ParserAction, returning nothing.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    internal delegate void ContextActionCallback(ParseState context, ParserAction action);
}
