using System.Collections.Generic;
using System.Drawing;
using System.Text;

using Veldevik.Common;

using Microsoft.CodeAnalysis;

namespace Veldevik.Syntax.Parsers.Roslyn
{
    /// <summary>
    /// Have some extension methods.
    /// </summary>
    public static class SymbolDisplayPartExtensions
    {
        /// <summary>
        /// HTML format specifier for color.
        /// </summary>
        public const string HtmlColor = "<font color={0}>{1}</font>";

        /// <summary>
        /// Converts text to display string as html, and colorizes that text.
        /// </summary>
        /// <param name="part">The symbol part.</param>
        /// <param name="useFormatting">If <c>True</c> use formatting, otherwise do not use.</param>
        /// <param name="colors">Colors for keyword text, for type text and for method text.</param>
        /// <returns>The result string.</returns>
        public static string ToDisplayString(
            this SymbolDisplayPart part, bool useFormatting, Color[] colors)
        {
            // Without formatting the raw text is returned as it is, neither HTML-escaped nor
            // coloured.
            if (!useFormatting)
                return part.ToString();

            // Text is HTML-escaped before it is wrapped in a font tag, so characters such as "<"
            // in generic names stay as text.
            string result = part.ToString().ToHtml();
            // Each colour falls back to its default when the array is null, too short or holds
            // Color.Empty; for a one-element array only the keyword colour is taken from it.
            Color typeColor = colors == null || colors.Length < 1 || colors[0] == Color.Empty ?
                Color.Blue : colors[0];
            Color classColor = colors == null || colors.Length < 2 || colors[1] == Color.Empty ?
                Color.Teal : colors[1];
            Color methodColor = colors == null || colors.Length < 3 || colors[2] == Color.Empty ?
                ParserConsts.DefaultMethodForeColor : colors[2];

            switch (part.Kind)
            {
                case SymbolDisplayPartKind.Keyword:
                    return string.Format(HtmlColor, ColorHelper.ColorToHtml(typeColor), result);
                case SymbolDisplayPartKind.ClassName:
                case SymbolDisplayPartKind.DelegateName:
                case SymbolDisplayPartKind.EnumName:
                case SymbolDisplayPartKind.InterfaceName:
                case SymbolDisplayPartKind.StructName:
                case SymbolDisplayPartKind.TypeParameterName:
                    return string.Format(HtmlColor, ColorHelper.ColorToHtml(classColor), result);
                case SymbolDisplayPartKind.MethodName:
                case SymbolDisplayPartKind.ExtensionMethodName:
                    return string.Format(HtmlColor, ColorHelper.ColorToHtml(methodColor), result);
                // Punctuation, spaces, names of locals and all other kinds come out escaped but
                // not coloured.
                default:
                    return result;
            }
        }

        /// <summary>
        /// Converts collection of texts to display string as html, and colorizes that texts.
        /// </summary>
        /// <param name="parts">The collection of symboldisplay parts.</param>
        /// <param name="useFormatting">If <c>True</c> use formatting, otherwise do not use.</param>
        /// <param name="colors">Colors for keyword text, for type text and for method text.</param>
        /// <returns>The result string.</returns>
        public static string ToDisplayString(
            this IList<SymbolDisplayPart> parts, bool useFormatting, Color[] colors)
        {
            StringBuilder builder = new StringBuilder();
            foreach (SymbolDisplayPart part in parts)
            {
                builder.Append(ToDisplayString(part, useFormatting, colors));
            }

            return builder.ToString();
        }
    }
}
