namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// Provides parser constants.
/// </summary>
public class ParserConsts
{
    /// <summary>
    /// Gets or sets default value that is used to delay the start of code
    /// completion list drop down.
    /// </summary>
    /// <remarks>
    /// Value is 0 which means that there will be no delay. Delay allows
    /// to not run code completion when user scrolls the document contents.
    /// </remarks>
    public static int DefaultCodeCompletionDelay = 0;

    /// <summary>
    /// Score is updated in timer handlers. This setting defines timer interval
    /// in milliseconds for changes. Default is 200. Bigger values can make
    /// text editing operations faster and inexact, smaller values slower and
    /// more exact. It is recommended to set value between 100 and 500 in the
    /// case of large files.
    /// </summary>
    public static int DefaultSyntaxInterval = 200;

    /// <summary>
    /// Parse is updated in timer handlers. This setting defines timer interval
    /// in milliseconds for changes. Default is 200. Bigger values can make
    /// text editing operations faster and inexact, smaller values slower and
    /// more exact. It is recommended to set value between 100 and 500 in the
    /// case of large files.
    /// </summary>
    public static int DefaultParseInterval = 200;

    /// <summary>
    /// Max document content length (in characters) that is sent to the LSP
    /// server. This value defines the content size at which a parser won't
    /// communicate with an LSP server. This setting is useful for performance
    /// enhancement with LSP based (or extension) parsers.
    /// </summary>
    /// <remarks>
    /// The default value is 500 and is designed to not hinder performance.
    /// </remarks>
    public static int DefaultLspMaxContentLength = 500;

    /// <summary>
    /// Default syntax parser options for LSP based parsers.
    /// </summary>
    public const SyntaxOptions DefaultLspSyntaxOptions = SyntaxOptions.Highlight |
        SyntaxOptions.BraceMatch
        | SyntaxOptions.Errors
        | SyntaxOptions.LineNumbers
        | SyntaxOptions.MiddleAndAtTheEndTriggers
        | SyntaxOptions.Outline
        | SyntaxOptions.QuoteMatch
        | SyntaxOptions.ShowDescription
        | SyntaxOptions.TrackEndOfLine
        | SyntaxOptions.ShowParameters
        | SyntaxOptions.ShowTabs
        | SyntaxOptions.CodeCompletion
        | SyntaxOptions.SelectionHighlight
        | SyntaxOptions.AutoEnclosePairs;

    /// <summary>
    /// Default code completion chars for LSP based parsers.
    /// </summary>
    /// <remarks>
    /// Characters: .(&lt;&gt;,:[/abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ=
    /// </remarks>
    public const string DefaultLspCodeCompletionChars = ".(<>,:[/abcdefghijklmnopqrstuvwxyz" +
        "ABCDEFGHIJKLMNOPQRSTUVWXYZ=";

    /// <summary>
    /// Default separator characters.
    /// Used by word selection commands such as click by double mouse button.
    /// </summary>
    public const string DefaultLspDelimiters = ";" + "." + "," + ":" + "'" + "\"" +
        "{" + "}" + "[" + "]" + "(" + ")" + "?" + "!" + "@" +
        "$" + "%" + "^" + "&" + "*" + "-" + "+" + "=" + "|" + "\\" + "/" +
        "<" + ">";
}
