/*
 * Initializes a ParseNode from a ParseContext, matching the ParseNodeInitHandler signature.
 */
namespace GrapeCity.ActiveReports.QueryDesigner.Serialization
{
    using System.Drawing.Drawing2D;
    using System.Drawing.Imaging;

    internal interface IParseNodeInitializer
    {
        void Init(ParseContext context, ParseNode parseNode);
    }
}
