using System;
using System.ComponentModel;
using System.Drawing;

namespace Veldevik.Syntax.Parsers.Lsp.Java;

/// <summary>
/// Represents a text syntax parser that supports Java language.
/// The parser uses (<see href="https://github.com/microsoft/vscode-languageserver-node">LSP</see>)
/// server internally to handle Java language requests.
/// </summary>
/// <remarks>
/// This component uses the Language Server Client component to take advantage of syntax analysis and code
/// completion provided by <see href="https://github.com/microsoft/vscode-java">Eclipse JDT server.</see>
/// </remarks>
[ToolboxItem(true)]
[ToolboxBitmap(typeof(JavaParser), "Images.JavaParser.Icon.bmp")]
[DesignerCategory("Code")]
public class JavaParser : LspParser
{
    /// <summary>
    /// Default syntax options for <see cref="JavaParser.Options"/> property.
    /// </summary>
    public static SyntaxOptions DefaultJavaSyntaxOptions = (SyntaxOptions)530543;

    /// <summary>
    /// Default characters for code completion requests for <see cref="JavaParser"/>.
    /// </summary>
    public static string DefaultJavaCodeCompletionChars = ".";

    /// <summary>
    /// Default smart format characters for <see cref="JavaParser"/> (characters that cause smart formatting actions).
    /// </summary>
    public static string DefaultJavaSmartFormatChars = "}";

    /// <summary>
    /// Default delimiters for <see cref="JavaParser"/>.
    /// </summary>
    public static string DefaultJavaDelimiters = @";.,:'""{}[]()?!@$%^&*-+=|\/<>";

    /// <summary>
    /// Raises indentation after a line whose last unclosed brace follows no line comment; a
    /// trailing quote or backtick after the brace keeps it from matching.
    /// </summary>
    private static string increasePattern = @"^((?!\/\/).)*(\{[^}""'`]*)$";
    /// <summary>
    /// Lowers indentation for a line starting with a closing bracket, brace or parenthesis,
    /// optionally after the end of a block comment opened on an earlier line.
    /// </summary>
    private static string decreasePattern =
        @"^((?!.*?\/\*).*\*/)?\s*[\)\}\]].*$";

    /// <summary>
    /// Initializes a new instance of the <see cref="JavaParser"/> class.
    /// </summary>
    public JavaParser()
        : this(null)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="JavaParser"/> class with the specified
    /// <see cref="Container"/>.
    /// </summary>
    /// <param name="container">The container for component.</param>
    public JavaParser(IContainer container)
        : base(container)
    {
        // Delimiters, options and completion characters are seeded from the public static
        // defaults, so changing those statics before construction changes every new parser.
        Delimiters = DefaultJavaDelimiters.ToCharArray();
        Options = DefaultJavaSyntaxOptions;
        CodeCompletionChars = DefaultJavaCodeCompletionChars.ToCharArray();
        // Tells the LSP base which file extension to use for documents sent to the server.
        LanguageExtension = ".java";
    }

    /// <summary>
    /// Gets an object that represents the current Java language workspace.
    /// </summary>
    public new JavaWorkspace Workspace
    {
        get
        {
            // The cast holds because CreateWorkspace always returns a JavaWorkspace.
            return (JavaWorkspace)base.Workspace;
        }
    }

    /// <summary>
    /// Gets the current code repository.
    /// </summary>
    [Browsable(false)]
    public JavaRepository? Repository
    {
        get
        {
            // Null until the base has created a repository, or when it holds one of another type.
            return CompletionRepository as JavaRepository;
        }
    }

    /// <inheritdoc/>
    public override CodeCompletion.ICodeCompletionRepository CreateRepository()
    {
        // The parser itself is passed as the document provider that supplies text to the server.
        return new JavaRepository(this, SyntaxTree);
    }

    /// <inheritdoc/>
    public override bool IsCodeCompletionChar(
        char ch,
        byte style,
        ref int interval)
    {
        // The delay is overridden only when the base has already accepted the character; otherwise
        // the interval is left as the base set it.
        bool result = base.IsCodeCompletionChar(ch, style, ref interval);
        if (result)
        {
            switch (GetCompletionType(ch))
            {
                case CodeCompletionType.InsertEntry:
                case CodeCompletionType.ReturnEntries:
                case CodeCompletionType.ListMembers:
                case CodeCompletionType.Tips:
                case CodeCompletionType.ParameterInfo:
                    // All listed completion kinds share the default delay; other kinds keep the
                    // interval chosen by the base.
                    interval = ParserConsts.DefaultCodeCompletionDelay;
                    break;
            }
        }

        return result;
    }

    /// <inheritdoc/>
    public override void ResetOptions()
    {
        Options = DefaultJavaSyntaxOptions;
    }

    /// <inheritdoc/>
    public override bool ShouldSerializeOptions()
    {
        // Reset and ShouldSerialize pairs must compare against the same defaults the constructor
        // applies, or the designer would persist unchanged values.
        return !DefaultJavaSyntaxOptions.Equals(Options);
    }

    /// <inheritdoc/>
    public override void ResetCodeCompletionChars()
    {
        CodeCompletionChars = DefaultJavaCodeCompletionChars.ToCharArray();
    }

    /// <inheritdoc/>
    public override bool ShouldSerializeCodeCompletionChars()
    {
        // Compared as strings because the arrays would differ by reference even with equal
        // contents.
        return new string(CodeCompletionChars) !=
            DefaultJavaCodeCompletionChars;
    }

    /// <inheritdoc/>
    public override void ResetSmartFormatChars()
    {
        SmartFormatChars = DefaultJavaSmartFormatChars.ToCharArray();
    }

    /// <inheritdoc/>
    public override bool ShouldSerializeSmartFormatChars()
    {
        return new string(SmartFormatChars) != DefaultJavaSmartFormatChars;
    }

    /// <inheritdoc/>
    protected override void InitLanguage()
    {
        // Must match LanguageID in JavaWorkspace, both being "java".
        Scheme.FileType = "java"; // must match language id on server
    }

    /// <inheritdoc/>
    protected override void InitTokenizer()
    {
        ((TextMate.TextMateParser)Tokenizer).InitIndentationRules(increasePattern, decreasePattern, null);
    }

    /// <inheritdoc/>
    protected override LspWorkspace CreateWorkspace()
    {
        return new JavaWorkspace();
    }
}
