/*
 * Colours each line by running a TextMate grammar over it and turning the theme rules that match
 * each token into lex styles in the scheme. The language configuration also drives folding, smart
 * indentation, comment strings and brace auto-completion. Setting FileName passes the file
 * extension to LanguageDefinition.LoadGrammar and rebuilds the brace pairs. Setting ThemeName
 * reloads the theme and asks for a full repaint. Between lines, the tokenizer stack is packed into
 * an int state and cached under that value, so the next line's ParseText call can resume from it.
 * A full reparse clears the collected identifiers, rebuilds fold ranges, then re-tokenizes every
 * line to collect identifiers for completion.
 */
using System.ComponentModel;
using System.Drawing;
using System.Text.RegularExpressions;
using Veldevik.Common;
using Veldevik.Syntax.CodeCompletion;
using Veldevik.Syntax.Lexer;
using TextMateSharp.Grammars;
using TextMateSharp.Themes;
using Color = System.Drawing.Color;

namespace Veldevik.Syntax.Parsers.TextMate;

/// <summary>
/// Parser based on <see cref="SyntaxParser"/> that can parse textmate formatted grammar.
/// </summary>
[ToolboxItem(true)]
[ToolboxBitmap(typeof(TextMateParser), "Parser.Generic.TextMate.Icon.bmp")]
public class TextMateParser : SyntaxParser
{
    /// <summary>
    /// Option set that ResetOptions restores; ShouldSerializeOptions writes Options only when they
    /// differ from this value.
    /// </summary>
    private const SyntaxOptions DefaultTextMateOptions = (SyntaxOptions)819207;

    /// <summary>
    /// Starts as Dark, so the constructor's UpdateTheme call loads the Dark theme before any
    /// grammar exists.
    /// </summary>
    private ThemeName themeName = ThemeName.Dark;
    /// <summary>
    /// Holds the grammar, theme and language configuration; it is never replaced, only loaded into
    /// by UpdateTheme and UpdateGrammar.
    /// </summary>
    private LanguageDefinition languageDefinition = new();

    // stack in state
    private IDictionary<int, IStateStack> stateStack
        = new Dictionary<int, IStateStack>();

    /// <summary>
    /// Maps a style name (rule name or colour composite) to its index in Scheme.Styles, so each
    /// distinct name creates only one LexStyle.
    /// </summary>
    private IDictionary<string, int> lexStyles = new Dictionary<string, int>();

    /// <summary>
    /// Per line index, the tokens produced by the last colouring pass of that line; each pass
    /// replaces the line's list.
    /// </summary>
    private IDictionary<int, IList<TokenData>> tokens
        = new Dictionary<int, IList<TokenData>>();

    /// <summary>
    /// Identifier text mapped to the rule or scope name found for it; CollectTokens fills it, Reset
    /// clears it, and CodeCompletion hands it to the repository.
    /// </summary>
    private IDictionary<string, string> validTokens = new Dictionary<string, string>();

    /// <summary>
    /// Opening character mapped to closing character, built by UpdateCodeCompletionChars; its keys
    /// also become CodeCompletionChars.
    /// </summary>
    private IDictionary<char, char> bracePairs = new Dictionary<char, char>();

    /// <summary>
    /// Characters that may follow the caret while still allowing a brace to be auto-closed;
    /// CompleteBrace refuses completion before any other non-blank character.
    /// </summary>
    private string closeBefore = string.Empty;

    /// <summary>
    /// One token of a line: its style index, its text and its start column.
    /// </summary>
    private class TokenData
    {
        public int Token { get; set; }

        public string TokenString { get; set; } = null!;

        public int Position { get; set; }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="TextMateParser"/> class.
    /// </summary>
    public TextMateParser()
    {
        // UseScheme is set first; UpdateTheme then clears Scheme.Styles and loads the default
        // theme, but no grammar is loaded until FileName is set, so ParseText falls back to the
        // base parser until then.
        UseScheme = true;
        UpdateTheme();
    }

    /// <summary>
    /// Gets or sets the file name of the source.
    /// </summary>
    /// <value>The file name.</value>
    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public override string FileName
    {
        get => base.FileName;
        set
        {
            // Only a real change reloads the grammar, so assigning the same name does not clear
            // the style and state caches.
            if (base.FileName != value)
            {
                base.FileName = value;
                OnFileNameChanged();
            }
        }
    }

    /// <summary>
    /// Gets or sets the current official TextMate theme.
    /// </summary>
    /// <value>The theme name.</value>
    /// <remarks>
    /// If set to <see cref="ThemeName.Custom"/>, you need to
    /// call <see cref="Lexer.LoadSchemeFromStorage()"/> or
    /// set the <see cref="Lexer.Scheme"/> manually with the new appearance of syntax.
    /// </remarks>
    [DefaultValue(ThemeName.Dark)]
    public ThemeName ThemeName
    {
        get => themeName;
        set
        {
            // Only a real change reloads the theme and triggers the full repaint in
            // OnThemeNameChanged.
            if (themeName != value)
            {
                themeName = value;
                OnThemeNameChanged();
            }
        }
    }

    /// <summary>
    /// Gets the current textmate language definition.
    /// </summary>
    public LanguageDefinition LanguageDefinition => languageDefinition;

    /// <summary>
    /// Creates a new instance of the repository that provides
    /// the logic of auto completion.
    /// </summary>
    /// <returns>The new instance of the repository.</returns>
    public override ICodeCompletionRepository CreateRepository()
    {
        // The repository receives this parser together with its case sensitivity and syntax tree;
        // CodeCompletion later casts it to ITextMateRepository.
        return new TextMateRepository(this, CaseSensitive, SyntaxTree);
    }

    /// <inheritdoc cref="SyntaxParser.ResetOptions"/>
    public override void ResetOptions() => Options = DefaultTextMateOptions;

    /// <inheritdoc cref="SyntaxParser.ShouldSerializeOptions"/>
    public override bool ShouldSerializeOptions() => Options != DefaultTextMateOptions;

    /// <summary>
    /// Determines if <see cref="SyntaxParser.UseScheme"/> should be serialized at browser.
    /// </summary>
    public virtual bool ShouldSerializeUseScheme() => UseScheme == false;

    /// <inheritdoc cref="SyntaxParser.ParseText(int, int, string, ref StringItemInfo[])" />
    public override int ParseText(int state, int line, string str, ref StringItemInfo[] colorData)
    {
        // Tokenizing needs both a grammar and a theme; if either is missing, or tokenizing yields
        // no result, the base parser colours the line instead.
        var grammar = languageDefinition.Grammar;
        var theme = languageDefinition.Theme;
        if (grammar != null && theme != null)
        {
            // An unknown state yields null, which TextMateSharp treats as the start of the
            // grammar, so the first line, or a line after the caches are cleared, restarts from
            // the root rule.
            var previousContext = GetStackFromState(state);
            // TimeSpan.MaxValue puts no time limit on tokenizing the line.
            var result = grammar.TokenizeLine(str, previousContext, TimeSpan.MaxValue);
            if (result is not null)
            {
                // The end-of-line stack is cached under its packed state before returning, so the
                // next line's call can fetch it again through GetStackFromState.
                state = GetStateFromStack(result.RuleStack);

                // process tokenize result
                ParseText(result, theme, line, str, ref colorData);
                return state;
            }
        }

        // Falls back when no grammar is loaded (for example, FileName is still empty), when the
        // theme is missing, or when tokenizing fails.
        return base.ParseText(state, line, str, ref colorData);
    }

    /// <inheritdoc />
    public override void CodeCompletion(
        string text,
        StringItemInfo[] textData,
        Point position,
        CodeCompletionArgs e)
    {
        // The completion type is computed first and stored on the args, then decides who handles
        // the request.
        e.CompletionType = GetCompletionType(e, textData, position);
        switch (e.CompletionType)
        {
            // Identifier-style completion goes to the repository with the collected validTokens;
            // the non-null cast requires CompletionRepository to implement ITextMateRepository.
            case CodeCompletionType.Structure:
            case CodeCompletionType.Variable:
            case CodeCompletionType.Member:

                // Variable or member or structure completion
                (CompletionRepository as ITextMateRepository)!
                    .CodeCompletion(e, text, position, validTokens);
                break;
            // Typing an opening character from bracePairs lands here, because the char overload of
            // GetCompletionType maps those keys to CompleteBrace.
            case CodeCompletionType.CompleteBrace:
                CompleteBrace(position, e);
                break;
            default:
                base.CodeCompletion(text, textData, position, e);
                break;
        }
    }

    /// <summary>
    /// Determines the code completion type by the specified char.
    /// </summary>
    /// <param name="ch">The character to be tested.</param>
    /// <returns>The result of completion.</returns>
    public override CodeCompletionType GetCompletionType(char ch)
    {
        // Characters from the configuration's auto-closing pairs take priority over the base
        // parser's classification.
        if (bracePairs.ContainsKey(ch))
        {
            return CodeCompletionType.CompleteBrace;
        }

        return base.GetCompletionType(ch);
    }

    /// <inheritdoc />
    public override void ReparseText()
    {
        // The order matters: Reset clears validTokens, ParseUnit rebuilds the fold ranges,
        // CollectTokens refills validTokens from a fresh tokenization, and only then does the base
        // reparse run.
        Reset();
        ParseUnit();
        CollectTokens();
        base.ReparseText();
    }

    /// <inheritdoc />
    public override void Reset()
    {
        base.Reset();
        // Identifiers are collected again from scratch on each reparse, so removed identifiers do
        // not linger in completion.
        validTokens.Clear();
    }

    /// <inheritdoc />
    public override int ParseText(
        int state,
        int line,
        string str,
        ref int pos,
        ref int len,
        ref int style)
    {
        // This overload consumes the whole line in one step and leaves the state unchanged; the
        // actual per-character colouring comes from the colorData overload.
        pos = str.Length;
        return state;
    }

    /// <inheritdoc />
    public override int GetSmartIndent(int index, bool autoIndent)
    {
        // With auto-indent on and non-empty indentation rules, the indent level is the level of
        // the fold range containing the line (0 outside any range); otherwise it returns -1.
        if (autoIndent)
        {
            var indentation = languageDefinition.Configuration?.IndentationRules;
            if (indentation is not null && indentation.IsEmpty == false)
            {
                if (FoldedRanges.FindRange(index) is not FoldedRange range)
                    return 0;
                return range.Level;
            }
        }

        return -1;
    }

    /// <inheritdoc />
    public override string? GetSmartIndentString(
        int index,
        bool autoIndent,
        bool useSpaces,
        int spacesInTab)
    {
        if (autoIndent)
        {
            // The base indent is the leading whitespace of the line where the enclosing fold range
            // starts; it is null when there are no rules or no range.
            var indentStr = GetMatchingIndentString(index);

            if (indentStr is not null)
            {
                // get the indent string of parent
                if (IsIndentEnd(index))
                {
                    return indentStr;
                }

                return indentStr + (useSpaces ? new string(' ', spacesInTab) : "\t");
            }
        }

        return null;
    }

    /// <inheritdoc />
    public override bool SmartFormat(
        ref Point pos,
        bool useSpace,
        int spacesInTab,
        ITextUndoList operations,
        string key = "")
    {
        // Reformatting happens only when the typed key's first character is in SmartFormatChars
        // and the caret line now matches the Decrease rule, such as typing a closing brace.
        if (!string.IsNullOrEmpty(key) &&
            SmartFormatChars is not null && SmartFormatChars.Contains(key[0]) &&
            IsIndentEnd(pos.Y))
        {
            string? str = Strings[pos.Y];
            // The column of the first non-blank character is taken before str is reused, because
            // it marks the end of the leading whitespace to replace.
            var firstSymbol = IndexOfNonWhitespaceChar(str);

            str = GetMatchingIndentString(pos.Y);
            if (str is not null)
            {
                // The undo operation replaces columns 0 to firstSymbol (the whole line start when
                // the line is blank) with the parent's indent, and the caret moves to one past
                // that indent's length.
                pos.X = str.Length + 1;
                operations.Add(
                    new TextUndo(
                        new Point(0, pos.Y),
                        new Point(firstSymbol >= 0 ? firstSymbol : 0, pos.Y),
                        str,
                        null));
            }
        }

        // Returns true even when nothing was reformatted.
        return true;
    }

    /// <inheritdoc/>
    public override string GetSingleLineComment()
    {
        // A non-empty lineComment from the language configuration wins over the base parser's
        // default.
        var comments = languageDefinition.Configuration?.Comments;
        if (!string.IsNullOrEmpty(comments?.LineComment))
            return comments.LineComment;

        return base.GetSingleLineComment();
    }

    /// <inheritdoc/>
    public override bool GetMultiLineComment(out string start, out string end)
    {
        var comments = languageDefinition.Configuration?.Comments;
        // Block comments are used only when the configuration gives exactly two entries, start and
        // end; any other count falls back to the base parser.
        if (comments?.BlockComment is not null && comments.BlockComment.Count == 2)
        {
            start = comments?.BlockComment[0].ToString()!;
            end = comments?.BlockComment[1].ToString()!;

            return true;
        }

        return base.GetMultiLineComment(out start, out end);
    }

    /// <summary>
    /// Initializes the indentation rules.
    /// </summary>
    /// <param name="increase">The value of the indentation increase rule.</param>
    /// <param name="decrease">The value of the indentation decrease rule.</param>
    /// <param name="unindent">The value of the indentation unindent rule.</param>
    public void InitIndentationRules(string? increase, string? decrease, string? unindent)
    {
        // Does nothing when no configuration is loaded; when indentation rules are missing, an
        // empty set is created and attached first.
        var configuration = LanguageDefinition?.Configuration;
        if (configuration is null)
            return;
        var indentation = configuration.IndentationRules;
        if (indentation is null)
        {
            indentation = new Indentation();
            configuration.IndentationRules = indentation;
        }

        // A null argument leaves the existing rule unchanged, so callers can override one rule
        // without touching the others.
        if (increase is not null)
            indentation.Increase = increase;
        if (decrease is not null)
            indentation.Decrease = decrease;
        if (unindent is not null)
            indentation.Unindent = unindent;
    }

    /// <summary>
    /// Gets the matching indent string.
    /// </summary>
    /// <param name="index">The source lines index.</param>
    /// <returns>The matching string.</returns>
    protected string? GetMatchingIndentString(int index)
    {
        // Returns the leading whitespace of the start line of the fold range that contains the
        // line. For example, a range starting at "\t\tfoo {" gives "\t\t", and a blank start line
        // gives an empty string.
        var indentation = languageDefinition.Configuration?.IndentationRules;
        if (indentation is not null && indentation.IsEmpty == false)
        {
            if (FoldedRanges.FindRange(index) is FoldedRange range)
            {
                var i = range.StartPoint.Y;
                // Guards against a range whose start line lies outside the current text.
                if (Strings is not null && i >= 0 && i < Strings.Count)
                {
                    var s = Strings[i];
                    var k = IndexOfNonWhitespaceChar(s);
                    if (k < 0)
                        return string.Empty;
                    return s[..k];
                }
            }
        }

        return null;
    }

    /// <summary>
    /// Determines if the line is an indentation end.
    /// </summary>
    /// <param name="index">The line.</param>
    /// <returns>The result.</returns>
    protected bool IsIndentEnd(int index)
    {
        // True only when the line exists and matches the Decrease rule; the regex is built on each
        // call from the current rules.
        if (Strings is not null && index >= 0 && index < Strings.Count)
        {
            string str = Strings[index];
            var indentation = languageDefinition.Configuration?.IndentationRules;
            if (indentation is not null && indentation.IsEmpty == false)
            {
                var regEx = new Regex(
                    indentation.Decrease,
                    RegexOptions.Compiled | RegexOptions.Singleline);
                return regEx.IsMatch(str);
            }
        }

        return false;
    }

    /// <inheritdoc />
    protected override void ProcessIndentationBasedFolding()
    {
        var indentation = languageDefinition.Configuration?.IndentationRules;
        // When indentation rules exist, ProcessFolding has already made ranges from them, so the
        // base indentation-based folding is skipped to avoid a second set of ranges.
        var useIndentation = indentation is not null && indentation.IsEmpty == false;

        // Do not perform indentation processing if indent rules can be used
        if (useIndentation)
            return;

        base.ProcessIndentationBasedFolding();
    }

    /// <summary>
    /// Processes folding for tab and space indent.
    /// </summary>
    protected virtual void ProcessFolding()
    {
        // Builds fold ranges from two sources: the configuration's folding markers and its
        // indentation Increase/Decrease rules. The Unindent rule is optional and compiled only
        // when present.
        Regex? indentStartRegEx = null,
            indentEndRegEx = null,
            indentUnindentRegEx = null;
        Regex? startMarkerRegEx = null,
            endMarkerRegEx = null;
        var folding = languageDefinition.Configuration?.Folding;

        var indentation = languageDefinition.Configuration?.IndentationRules;
        var useIndentation = indentation is not null && indentation.IsEmpty == false;
        if (useIndentation)
        {
            indentStartRegEx = new Regex(
                indentation!.Increase,
                RegexOptions.Compiled | RegexOptions.Singleline);
            indentEndRegEx = new Regex(
                indentation.Decrease,
                RegexOptions.Compiled | RegexOptions.Singleline);
            indentUnindentRegEx = string.IsNullOrEmpty(indentation.Unindent) ? null :
                new Regex(
                    indentation.Unindent,
                    RegexOptions.Compiled | RegexOptions.Singleline);
        }

        var useMarkers = folding is not null && folding.IsEmpty == false;
        if (useMarkers)
        {
            startMarkerRegEx = new Regex(
                folding!.Markers.Start,
                RegexOptions.Compiled | RegexOptions.Singleline);
            endMarkerRegEx = new Regex(
                folding.Markers.End,
                RegexOptions.Compiled | RegexOptions.Singleline);
        }

        // With neither markers nor indentation rules there is nothing to fold, so FoldedRanges is
        // left untouched.
        if (!(useMarkers || useIndentation))
            return;

        // One stack is shared by both sources, so an end match of either kind closes the most
        // recently opened range of either kind; each new range's level is the stack depth plus
        // one.
        IList<IRange> stack = new List<IRange>();
        FoldedRanges.BeginUpdate();
        try
        {
            // Each line is checked in a fixed order: marker starts, marker ends, the Unindent
            // skip, indentation starts, then indentation ends. A line such as "{ }" therefore
            // opens and closes a range on the same line.
            for (var i = 0; i < Strings!.Count; i++)
            {
                var str = Strings[i];

                var matches = startMarkerRegEx?.Matches(str);
                if (matches is not null)
                {
                    foreach (Match match in matches)
                    {
                        if (match.Success)
                        {
                            // The range initially spans only the match; its EndPoint is set when a
                            // matching end is found.
                            IRange rangeStart = new FoldedRange(
                                new Point(match.Index, i),
                                new Point(match.Index + match.Length, i),
                                stack.Count + 1);
                            FoldedRanges.Add(rangeStart);
                            stack.Add(rangeStart);
                        }
                    }
                }

                matches = endMarkerRegEx?.Matches(str);
                if (matches is not null)
                {
                    foreach (Match match in matches)
                    {
                        if (match.Success)
                        {
                            IRange? range = null;
                            // An end match with no open range is ignored rather than closing
                            // anything.
                            if (stack.Count > 0)
                            {
                                range = stack[stack.Count - 1];
                                stack.RemoveAt(stack.Count - 1);
                            }

                            if (range is not null)
                            {
                                range.EndPoint = new Point(match.Index + match.Length, i);
                            }
                        }
                    }
                }

                // just skip this one line break
                if (indentUnindentRegEx is not null && indentUnindentRegEx.IsMatch(str))
                    continue;

                // A line matching Unindent never reaches here, so it neither opens nor closes
                // indentation ranges, though marker matches on it still count.
                matches = indentStartRegEx?.Matches(str);
                if (matches is not null)
                {
                    foreach (Match match in matches)
                    {
                        if (match.Success)
                        {
                            IRange rangeStart = new FoldedRange(
                                new Point(match.Index, i),
                                new Point(match.Index + match.Length, i),
                                stack.Count + 1);
                            FoldedRanges.Add(rangeStart);
                            stack.Add(rangeStart);
                        }
                    }
                }

                matches = indentEndRegEx?.Matches(str);
                if (matches is not null)
                {
                    foreach (Match match in matches)
                    {
                        if (match.Success)
                        {
                            IRange? range = null;
                            if (stack.Count > 0)
                            {
                                range = stack[stack.Count - 1];
                                stack.RemoveAt(stack.Count - 1);
                            }

                            if (range is not null)
                            {
                                range.EndPoint = new Point(match.Index + match.Length, i);
                            }
                        }
                    }
                }
            }

            // Ranges still open after the last line are closed at column 0 of the line after the
            // end of the text.
            foreach (var item in stack)
            {
                item.EndPoint = new Point(0, Strings.Count);
            }
        }
        finally
        {
            // EndUpdate runs in finally, so an exception from a regex or the range list still ends
            // the batch update.
            FoldedRanges.EndUpdate();
        }
    }

    /// <summary>
    /// Determines if the token is a valid identifier.
    /// </summary>
    /// <param name="tokenValue">The token string.</param>
    /// <returns><c>true</c> if the specified token is valid identifier,
    /// <c>false</c> otherwise.</returns>
    protected virtual bool IsValidToken(string tokenValue)
    {
        // Accepts identifier-like text only. For example, "_foo1" passes, while "1foo" fails on
        // its first character and "a-b" fails on the hyphen.
        if (string.IsNullOrWhiteSpace(tokenValue))
            return false;

        var first = tokenValue[0];
        bool firstValid = char.IsLetter(first) || first == '_';

        if (!firstValid) // must start with a letter
            return false;

        // the rest must be letters, digits, or underscores
        foreach (char ch in tokenValue)
        {
            if (!(char.IsLetterOrDigit(ch) || ch == '_'))
                return false;
        }

        return true;
    }

    /// <summary>
    /// Determines whether the provided scopes and rules indicate that
    /// the sentence is valid and provides a corresponding rule name.
    /// </summary>
    /// <param name="scopes">The scopes.</param>
    /// <param name="rules">The rules.</param>
    /// <param name="ruleName">When this method returns, contains the name of the
    /// rule if the sentence is valid; otherwise, an empty string.</param>
    /// <returns>
    /// <c>true</c> if the sentence is valid and a rule name exists; otherwise, <c>false</c>.
    /// </returns>
    protected virtual bool IsValidRulesOrScopes(
        List<string> scopes,
        List<ThemeTrieElementRule> rules,
        out string ruleName)
    {
        // The first matched theme rule with a non-empty name decides the result. Scopes are
        // consulted only when no rule has a name.
        ruleName = string.Empty;
        foreach (var rule in rules)
        {
            if (!string.IsNullOrEmpty(rule.name))
            {
                ruleName = rule.name;
                return true;
            }
        }

        // Any scope containing comment, punctuation, string or preprocessor as a substring rejects
        // the token. Otherwise the last scope scanned becomes the name, so ["source.c",
        // "entity.name.function.c"] yields "entity.name.function.c".
        foreach (var scope in scopes)
        {
            if (scope.Contains("comment"))
            {
                return false;
            }

            if (scope.Contains("punctuation"))
            {
                return false;
            }

            if (scope.Contains("string"))
            {
                return false;
            }

            if (scope.Contains("preprocessor")) // preprocessor in c
            {
                return false;
            }

            ruleName = scope;
        }

        return !string.IsNullOrEmpty(ruleName);
    }

    /// <summary>
    /// Collects valid tokens at once time of parse.
    /// </summary>
    protected virtual void CollectTokens()
    {
        // Tokenizes the whole text from the grammar's start, passing each line's RuleStack to the
        // next. It does not use the stateStack cache, so this pass is independent of the colouring
        // pass.
        if (Strings is null)
            return;
        IStateStack stack = null!;
        var grammar = languageDefinition.Grammar;
        var theme = languageDefinition.Theme;
        if (grammar != null && theme != null)
        {
            foreach (var line in Strings)
            {
                var result = grammar.TokenizeLine(line, stack, TimeSpan.MaxValue);
                stack = result.RuleStack;

                foreach (var token in result.Tokens)
                {
                    // Token indexes are clamped to the line length so Substring cannot run past
                    // the end of the line.
                    var sIndex = token.StartIndex > line.Length ? line.Length : token.StartIndex;
                    var eIndex = token.EndIndex > line.Length ? line.Length : token.EndIndex;
                    var currentToken = line.Substring(sIndex, eIndex - sIndex);
                    // The first occurrence of an identifier keeps its name; later occurrences with
                    // other scopes do not overwrite it.
                    if (!validTokens.ContainsKey(currentToken) &&
                        IsValidToken(currentToken) &&
                        IsValidRulesOrScopes(token.Scopes, theme.Match(token.Scopes), out string name))
                    {
                        validTokens[currentToken] = name;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Parses blocks(program unit such as class declaration or method declaration
    /// for object programming languages)
    /// in text.
    /// </summary>
    protected virtual void ParseUnit()
    {
        // Builds fold ranges for the whole text; indentation-based folding is added only when that
        // option flag is set, and it is skipped again inside ProcessIndentationBasedFolding when
        // indentation rules exist.
        if (Strings is null)
            return;
        ProcessFolding();

        if (Options.HasFlag(SyntaxOptions.IndentationBasedFolding))
        {
            ProcessIndentationBasedFolding();
        }
    }

    /// <summary>
    /// Completes a brace.
    /// </summary>
    /// <param name="position">The position to complete.</param>
    /// <param name="e">The event data.</param>
    /// <returns>The completion result.</returns>
    protected virtual bool CompleteBrace(Point position, CodeCompletionArgs e)
    {
        string s = string.Empty;
        // The character just before the caret is the one that was typed; at column 0 the first
        // character of the line is used instead.
        string text = Strings![position.Y];

        // check the current char
        char ch = text[Math.Max(0, position.X - 1)];

        // test if parenthesis is appropriately closed
        if (position.X < text.TrimEnd().Length)
        {
            string str = text.Substring(position.X, 1);
            if (string.IsNullOrEmpty(closeBefore) || !closeBefore.Contains(str))
            {
                return false;
            }
        }

        if (bracePairs.ContainsKey(ch))
        {
            // The inserted text is a space, the caret-and-select marker, then the closing
            // character, so the caret ends up between the pair.
            s = $"{' '}{SyntaxConsts.DefaultCaretAndSelectSymbol}{bracePairs[ch]}";
        }

        if (!string.IsNullOrEmpty(s))
        {
            // The completion spans zero width at the caret, uses a BraceInfo provider carrying the
            // text, and is shown immediately with no delay.
            e.EndPosition = position;
            e.StartPosition = position;
            e.Provider = new BraceInfo();
            ((BraceInfo)e.Provider).Brace = s;
            e.SelIndex = 0;
            e.Interval = 0;
            e.NeedShow = true;

            return true;
        }

        return false;
    }

    /// <summary>
    /// Updates the lexer's scheme.
    /// </summary>
    protected virtual void UpdateTheme()
    {
        // Style indexes and colours depend on the theme, so the scheme styles, the cached state
        // stacks and the name-to-index map are all dropped together.
        Scheme.Styles.Clear();
        stateStack.Clear();
        lexStyles.Clear();

        // With Custom, no theme is loaded; the appearance must then come from the scheme, as
        // described on ThemeName.
        if (themeName != ThemeName.Custom)
        {
            languageDefinition.LoadTheme(themeName);
        }
    }

    /// <summary>
    /// Updates code completion chars.
    /// </summary>
    protected virtual void UpdateCodeCompletionChars()
    {
        bracePairs.Clear();
        // Without a configuration this is null, which CompleteBrace treats like an empty string.
        closeBefore = languageDefinition.Configuration?.AutoCloseBefore!;
        var autoClosingPairs = languageDefinition.Configuration?.AutoClosingPairs;
        if (autoClosingPairs is not null)
        {
            if (autoClosingPairs.CharPairs is not null)
            {
                // Char pairs count only when they have exactly two entries; a later pair with the
                // same opening character replaces an earlier one.
                foreach (var pair in autoClosingPairs.CharPairs)
                {
                    if (pair.Count == 2)
                    {
                        bracePairs[pair[0]] = pair[1];
                    }
                }
            }

            if (autoClosingPairs.AutoPairs is not null)
            {
                foreach (var pair in autoClosingPairs.AutoPairs)
                {
                    // Only single-character open and close strings can become brace pairs;
                    // multi-character pairs are ignored.
                    if (!string.IsNullOrEmpty(pair.Open) && pair.Open.Length == 1 && pair.Close.Length == 1)
                    {
                        bracePairs[pair.Open.ToCharArray().First()] = pair.Close.ToCharArray().First();
                    }
                }
            }
        }

        // Completion is triggered exactly by the opening characters collected above, and an empty
        // set when no pairs are configured.
        CodeCompletionChars = bracePairs.Keys.ToArray();
    }

    /// <summary>
    /// Gets the grammar extension.
    /// </summary>
    /// <returns>The grammar extension.</returns>
    protected virtual string GetGrammarExtension()
    {
        // Returns the extension with its dot, such as ".cs" for "test.cs", or an empty string when
        // no file name is set.
        if (!string.IsNullOrEmpty(FileName))
        {
            return Path.GetExtension(FileName);
        }

        return string.Empty;
    }

    /// <summary>
    /// Updates the lexer's scheme and code completion chars.
    /// </summary>
    protected virtual void UpdateGrammar()
    {
        var extension = GetGrammarExtension();

        // The scheme's file type follows the extension, and all style and state caches are cleared
        // before the new grammar is loaded, because old style indexes and stacks belong to the
        // previous grammar.
        Scheme.Styles.Clear();
        Scheme.FileType = extension;
        stateStack.Clear();
        lexStyles.Clear();

        languageDefinition.LoadGrammar(extension);
        // Brace pairs come from the configuration that comes with the new grammar, so they must be
        // rebuilt after it loads.
        UpdateCodeCompletionChars();
    }

    /// <summary>
    /// Called when <see cref="FileName"/> property changes.
    /// </summary>
    protected virtual void OnFileNameChanged()
    {
        UpdateGrammar();
    }

    /// <summary>
    /// Called when <see cref="ThemeName"/> property changes.
    /// </summary>
    protected virtual void OnThemeNameChanged()
    {
        UpdateTheme();

        // needs to repaint the text
        Notify(new SyntaxParserEventArgs(
            stylesChanged: true,
            wordsChanged: true,
            fromLine: 0,
            toLine: int.MaxValue));
    }

    /// <summary>
    /// Parses a single unit of text and returns the new state.
    /// </summary>
    /// <param name="result">The tokenize result.</param>
    /// <param name="theme">The theme of result. </param>
    /// <param name="line">The line index.</param>
    /// <param name="str">The string being parsed.</param>
    /// <param name="colorData">Colors of <paramref name="str"/> characters.</param>
    protected virtual void ParseText(
        ITokenizeLineResult result,
        Theme theme, int line,
        string str,
        ref StringItemInfo[] colorData)
    {
        // A fresh token list replaces any earlier list for this line.
        var lineTokens = new List<TokenData>();
        if (!tokens.ContainsKey(line))
        {
            tokens.Add(line, lineTokens);
        }
        else
        {
            tokens[line] = lineTokens;
        }

        var strLen = str.Length;
        foreach (var token in result.Tokens)
        {
            var sIndex = token.StartIndex > str.Length ? str.Length : token.StartIndex;
            var eIndex = token.EndIndex > str.Length ? str.Length : token.EndIndex;
            var fontStyle = -1;
            var foreColorId = -1;
            var backColorId = -1;
            var tokenString = string.Empty;
            // Over the matched theme rules, the first non-empty name, the first positive
            // foreground, the first positive background and the first positive font style are
            // taken; -1 marks "not found", which later maps to Color.Empty or a regular font.
            foreach (var tokenAttribute in theme.Match(token.Scopes))
            {
                if (string.IsNullOrEmpty(tokenString) && !string.IsNullOrEmpty(tokenAttribute.name))
                {
                    tokenString = tokenAttribute.name;
                }

                if (foreColorId == -1 && tokenAttribute.foreground > 0)
                    foreColorId = tokenAttribute.foreground;

                if (backColorId == -1 && tokenAttribute.background > 0)
                    backColorId = tokenAttribute.background;

                if (fontStyle == -1 && tokenAttribute.fontStyle > 0)
                    fontStyle = (int)tokenAttribute.fontStyle;
            }

            var bkColor = GetColor(backColorId, theme);
            var foreColor = GetColor(foreColorId, theme);
            var fStyle = GetFontStyle(fontStyle);

            // Tokens with a rule name share that name's style; unnamed tokens are keyed by their
            // colour and font combination.
            var tokenInt = FindOrAddLexStyle(
                tokenString,
                bkColor,
                foreColor,
                fStyle);

            var tokenData = new TokenData
            {
                Position = sIndex,
                TokenString = str[sIndex..eIndex],
                Token = tokenInt,
            };
            lineTokens.Add(tokenData);

            // Each character gets the style index plus one (index 3 is stored as 4); the loop
            // stops at the string length, and colorData must be at least that long.
            for (var i = sIndex; i < Math.Min(eIndex, strLen); i++)
            {
                colorData[i].Data = (byte)(tokenInt + 1);
                colorData[i].TextStyle = TextStyle.None;
            }
        }
    }

    private int FindOrAddLexStyle(
        Color bkColor,
        Color foreColor,
        System.Drawing.FontStyle fontStyle)
    {
        var name =
            $"{bkColor.ToString()}-{foreColor.ToString()}-{fontStyle.ToString()}";
        if (lexStyles.TryGetValue(name, out var lexStyle))
            return lexStyle;

        ILexStyle? item = new LexStyle(Scheme);
        item.Name = name;
        item.FontStyle = fontStyle;
        item.BackColor = bkColor;
        item.ForeColor = foreColor;

        Scheme.Styles.Add(item);
        lexStyle = item.Index;
        lexStyles[name] = lexStyle;
        return lexStyle;
    }

    /// <summary>
    /// Uses the rule name when there is one, otherwise a composite of back colour, fore colour and
    /// font style. The first style created under a name is reused later even if a later token's
    /// colours differ.
    /// </summary>
    private int FindOrAddLexStyle(
        string name,
        Color bkColor,
        Color foreColor,
        System.Drawing.FontStyle fontStyle)
    {
        name = string.IsNullOrEmpty(name)
            ? $"{bkColor.ToString()}-{foreColor.ToString()}-{fontStyle.ToString()}"
            : name;
        if (lexStyles.TryGetValue(name, out var lexStyle))
            return lexStyle;

        ILexStyle? item = new LexStyle(Scheme);
        item.Name = name;
        item.FontStyle = fontStyle;
        item.BackColor = bkColor;
        item.ForeColor = foreColor;

        Scheme.Styles.Add(item);
        lexStyle = item.Index;
        lexStyles[name] = lexStyle;
        return lexStyle;
    }

    /// <summary>
    /// Returns null for a state that was never cached or was cleared by a theme or grammar change.
    /// </summary>
    private IStateStack GetStackFromState(int state)
    {
        if (stateStack.TryGetValue(state, out var stack))
            return stack;

        return null!;
    }

    private int GetStackState(StateStack stack)
    {
        // Packs the stack depth above bit 20 and adds the rule id. For example, depth 2 and rule
        // id 15 give 2 << 20 = 2097152, plus 15, which is 2097167.
        var state = stack.Depth << 20;
        if (stack.RuleId is not null)
            state += stack.RuleId.Id;

        return state;
    }

    private int GetStateFromStack(IStateStack stack)
    {
        // Assumes the tokenizer returns the concrete StateStack type, since the packing reads its
        // Depth and RuleId.
        var r = (stack as StateStack)!;
        int state = GetStackState(r);
        stateStack[state] = r;
        return state;
    }

    private System.Drawing.FontStyle GetFontStyle(int fontStyle)
    {
        // Maps the theme's Italic, Underline and Bold flags onto the System.Drawing equivalents;
        // -1 (no rule set a style) stays Regular.
        var style = System.Drawing.FontStyle.Regular;
        if (fontStyle == -1)
            return style;
        if ((fontStyle & (int)Veldevik.Syntax.Parsers.TextMate.FontStyle.Italic) != 0)
            style |= System.Drawing.FontStyle.Italic;
        if ((fontStyle & (int)Veldevik.Syntax.Parsers.TextMate.FontStyle.Underline) != 0)
            style |= System.Drawing.FontStyle.Underline;
        if ((fontStyle & (int)Veldevik.Syntax.Parsers.TextMate.FontStyle.Bold) != 0)
            style |= System.Drawing.FontStyle.Bold;
        return style;
    }

    private Color GetColor(int colorId, Theme theme)
    {
        // -1 means no matched rule supplied the colour, so Color.Empty is returned; otherwise the
        // theme's colour string for that id is converted with ColorHelper.HexToColor.
        if (colorId == -1)
            return Color.Empty;
        return ColorHelper.HexToColor(theme.GetColor(colorId));
    }
}
