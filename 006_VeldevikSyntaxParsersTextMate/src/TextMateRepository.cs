using System.Drawing;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.TextMate;

/// <summary>
/// Names of the themes a <see cref="TextMateParser"/> can load; <see cref="Custom"/> loads none.
/// </summary>
public enum ThemeName
{
    Dark,
    DarkPlus,
    Light,
    LightPlus,
    VSDark,
    VSLight,
    Custom,
}

/// <summary>
/// TextMate font style bits of a theme rule.
/// </summary>
[Flags]
public enum FontStyle
{
    None = 0,
    Italic = 1,
    Bold = 2,
    Underline = 4,
    Strikethrough = 8,
}

/// <summary>
/// Completion of the words a TextMate parser collected from the text, and of the grammar's snippets.
/// </summary>
public interface ITextMateRepository : ICodeCompletionRepository
{
    void CodeCompletion(CodeCompletionArgs e, string text, Point position, IDictionary<string, string> validTokens);
}

public class TextMateRepository : CodeCompletionRepository, ITextMateRepository
{
    private readonly TextMateParser parser;

    public TextMateRepository(TextMateParser parser, bool caseSensitive, ISyntaxTree syntaxTree)
        : base(caseSensitive, syntaxTree)
    {
        this.parser = parser;
    }

    /// <summary>
    /// Lists the collected words that start with the word left of the position, then the snippets whose
    /// shortcut does; an exact match of the whole word is left out.
    /// </summary>
    public void CodeCompletion(CodeCompletionArgs e, string text, Point position, IDictionary<string, string> validTokens)
    {
        var line = text ?? string.Empty;
        int end = Math.Min(position.X, line.Length);
        int start = end;
        while (start > 0 && (char.IsLetterOrDigit(line[start - 1]) || line[start - 1] == '_'))
            start--;
        var prefix = line.Substring(start, end - start);
        var comparison = CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
        var list = new ListMembers();
        foreach (var pair in validTokens.OrderBy(p => p.Key, StringComparer.OrdinalIgnoreCase))
        {
            if (pair.Key.StartsWith(prefix, comparison) && !string.Equals(pair.Key, prefix, comparison))
            {
                var member = list.Add();
                member.Name = pair.Key;
                member.Description = pair.Value;
            }
        }

        var snippets = parser.LanguageDefinition.Snippets;
        if (snippets != null)
        {
            var snippetMembers = new CodeSnippetMembers();
            snippetMembers.FillMembers(snippets, (int)MemberImageIndex.Snippet);
            foreach (var member in snippetMembers.OfType<IListMember>())
                if (member.Name != null && member.Name.StartsWith(prefix, comparison))
                    list.Add(member);
        }

        e.Provider = list;
        e.StartPosition = new Point(start, position.Y);
        e.EndPosition = new Point(end, position.Y);
        e.NeedShow = list.Count > 0;
    }
}

public static class ThemeNameExtensions
{
    /// <summary>
    /// The TextMateSharp theme of the same name; VSDark and VSLight are its Visual Studio themes.
    /// </summary>
    public static TextMateSharp.Grammars.ThemeName ToRegistryTheme(this ThemeName themeName) => themeName switch
    {
        ThemeName.VSDark => TextMateSharp.Grammars.ThemeName.VisualStudioDark,
        ThemeName.VSLight => TextMateSharp.Grammars.ThemeName.VisualStudioLight,
        _ => (TextMateSharp.Grammars.ThemeName)Enum.Parse(typeof(TextMateSharp.Grammars.ThemeName), themeName.ToString()),
    };
}
