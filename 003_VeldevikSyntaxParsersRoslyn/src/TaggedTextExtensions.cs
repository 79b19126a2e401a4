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
    public static class TaggedTextExtensions
    {
        /// <summary>
        /// HTML format specifier for color.
        /// </summary>
        public const string HtmlColor = "<font color={0}>{1}</font>";

        /// <summary>
        /// Converts text to display string as html, and colorizes that text.
        /// </summary>
        /// <param name="text">The text element.</param>
        /// <param name="useFormatting">If <c>True</c> use formatting, otherwise do not use.</param>
        /// <param name="colors">Colors for keyword text, for type text and for method text.</param>
        /// <returns>The result string.</returns>
        public static string ToDisplayString(
            this TaggedText text, bool useFormatting, Color[] colors)
        {
            // Without formatting the raw text is returned as it is, neither escaped nor coloured.
            if (!useFormatting)
                return text.ToString();

            string result = text.ToString().ToHtml();
            // Slot 0 colours keywords, slot 1 type names and slot 2 method names; each missing or
            // empty slot falls back to its default.
            Color typeColor = colors == null || colors.Length < 1 || colors[0] == Color.Empty ?
                Color.Blue : colors[0];
            Color classColor = colors == null || colors.Length < 2 || colors[1] == Color.Empty ?
                Color.Teal : colors[1];
            Color methodColor = colors == null || colors.Length < 3 || colors[2] == Color.Empty ?
                ParserConsts.DefaultMethodForeColor : colors[2];

            switch (text.Tag)
            {
                case TextTags.Keyword:
                    return string.Format(HtmlColor, ColorHelper.ColorToHtml(typeColor), result);
                case TextTags.Struct:
                case TextTags.Enum:
                case TextTags.TypeParameter:
                case TextTags.Class:
                case TextTags.Delegate:
                case TextTags.Interface:
                    return string.Format(HtmlColor, ColorHelper.ColorToHtml(classColor), result);
                case TextTags.Method:
                case TextTags.ExtensionMethod:
                    return string.Format(HtmlColor, ColorHelper.ColorToHtml(methodColor), result);
                // Tags not listed here stay escaped but get no colour.
                default:
                    return result;
            }
        }

        /// <summary>
        /// Converts collection of texts to display string as html, and colorizes that texts.
        /// </summary>
        /// <param name="texts">The collection of text.</param>
        /// <param name="useFormatting">If <c>True</c> use formatting, otherwise do not use.</param>
        /// <param name="colors">Colors for keyword text, for type text and for method text.</param>
        /// <returns>The result string.</returns>
        public static string ToDisplayString(
            this IList<TaggedText> texts, bool useFormatting, Color[] colors)
        {
            StringBuilder builder = new StringBuilder();
            foreach (TaggedText text in texts)
            {
                builder.Append(ToDisplayString(text, useFormatting, colors));
            }

            return builder.ToString();
        }
    }
}
