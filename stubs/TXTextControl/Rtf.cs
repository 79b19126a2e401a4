// Stand-in helper for the report and text stand-ins (not served libraries): RTF as plain text,
// read and written without a window.
using System.Globalization;
using System.Linq;
using System.Text;

internal static class Rtf
{
    /// <summary>The text of an RTF document: paragraphs, line breaks, tabs and characters; groups such as fonts, colours and pictures are skipped.</summary>
    internal static string ToText(string rtf)
    {
        var text = new StringBuilder();
        var skip = new System.Collections.Generic.Stack<bool>();
        var skipping = false;
        var ansi = Encoding.GetEncoding(1252);
        for (var i = 0; i < (rtf ?? "").Length; i++)
        {
            var c = rtf[i];
            if (c == '{') { skip.Push(skipping); if (i + 2 < rtf.Length && rtf[i + 1] == '\\' && rtf[i + 2] == '*') skipping = true; continue; }
            if (c == '}') { skipping = skip.Count > 0 && skip.Pop(); continue; }
            if (c == '\r' || c == '\n') continue;
            if (c != '\\') { if (!skipping) text.Append(c); continue; }
            if (++i >= rtf.Length) break;
            c = rtf[i];
            if (c == '\\' || c == '{' || c == '}') { if (!skipping) text.Append(c); continue; }
            if (c == '\'') { if (!skipping && i + 2 < rtf.Length) text.Append(ansi.GetString(new[] { byte.Parse(rtf.Substring(i + 1, 2), NumberStyles.HexNumber) })); i += 2; continue; }
            if (!char.IsLetter(c)) continue;
            var start = i;
            while (i < rtf.Length && char.IsLetter(rtf[i])) i++;
            var word = rtf.Substring(start, i - start);
            var numStart = i;
            if (i < rtf.Length && (rtf[i] == '-' || char.IsDigit(rtf[i]))) { i++; while (i < rtf.Length && char.IsDigit(rtf[i])) i++; }
            var number = rtf.Substring(numStart, i - numStart);
            if (i >= rtf.Length || rtf[i] != ' ') i--;
            if (new[] { "fonttbl", "colortbl", "stylesheet", "info", "pict", "header", "footer", "object" }.Contains(word)) { skipping = true; continue; }
            if (skipping) continue;
            if (word == "par" || word == "line") text.Append('\n');
            else if (word == "tab") text.Append('\t');
            else if (word == "u" && number.Length > 0) { text.Append((char)(short)int.Parse(number)); if (i + 1 < rtf.Length && rtf[i + 1] == '?') i++; }
        }
        return text.ToString().TrimEnd('\n');
    }

    /// <summary>A plain RTF document of the text.</summary>
    internal static string FromText(string text) =>
        @"{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\fs20 " + string.Concat((text ?? "").Replace("\r\n", "\n").Select(c =>
            c == '\\' || c == '{' || c == '}' ? "\\" + c : c == '\n' ? @"\par " : c == '\t' ? @"\tab " : c > 127 ? $"\\u{(short)c}?" : c.ToString())) + "}";
}
