using System.IO;
using System.Linq;
using Veldevik.Syntax.Parsers.TextMate;

namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// Implements text parser based on TextMateSharp.
/// </summary>
/// <remarks>
/// This class is designed to perform text tokenizations following the language syntax
/// of textmate language files ".tmLanguage" .
/// </remarks>
public class TextMateTokenizer : TextMateParser
{
    /// <summary>
    /// Initializes new instance.
    /// </summary>
    public TextMateTokenizer()
    {
        // Default theme until another is loaded.
        ThemeName = ThemeName.VSLight;
    }

    /// <summary>
    /// Gets or sets a value indicating whether the document is dirty and
    /// should be reparsed.
    /// </summary>
    public bool IsDirty { get; set; } = true;

    /// <summary>
    /// Gets or sets file grammar extension (such as .py for python, .cs for c#, etc).
    /// </summary>
    public virtual string LanguageExtension
    {
        get
        {
            return languageExtension;
        }

        set
        {
            // Assigning the same extension does not reload the grammar.
            if (languageExtension != value)
            {
                languageExtension = value;
                OnLanguageExtensionChanged();
            }
        }
    }

    /// <summary>
    /// Reparses the text if source text has been changed.
    /// Reparsation uses indentation rules, if specified in grammar file.
    /// </summary>
    public virtual void ReparseIfNeeded()
    {
        // Without indentation rules nothing is reparsed and IsDirty stays set, so rules loaded
        // later still cause a reparse.
        var ind = LanguageDefinition?.Configuration?.IndentationRules;
        if (ind is null || ind.IsEmpty)
            return;

        if (!IsDirty)
            return;

        ReparseText();
        // Cleared only after ReparseText returns; if it throws, the text stays dirty.
        IsDirty = false;
    }

    /// <summary>
    /// Loads theme from a file (theme must follow the same json format as in VS Code).
    /// </summary>
    /// <param name="path">Path to theme file on the disk.</param>
    /// <returns>True if succeeded, otherwise false.</returns>
    public bool LoadThemeFromPath(string path)
        => LanguageDefinition.LoadThemeFromPath(path, null);

    /// <summary>
    /// Loads theme from a stream.
    /// </summary>
    /// <param name="stream">Stream with opened file.</param>
    /// <returns>True if succeeded, otherwise false.</returns>
    public bool LoadThemeFromStream(Stream stream)
        => LanguageDefinition.LoadThemeFromStream(stream, null);

    /// <summary>
    /// Called when language extension is changed.
    /// </summary>
    protected virtual void OnLanguageExtensionChanged()
        => UpdateGrammar();

    /// <inheritdoc/>
    protected override string GetGrammarExtension()
        => languageExtension;

    /// <summary>
    /// Starts empty until an extension is assigned.
    /// </summary>
    private string languageExtension = string.Empty;
}
