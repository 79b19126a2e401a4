using OmniSharp.Extensions.LanguageServer.Protocol.Models;

namespace Veldevik.Syntax.Parsers.Lsp.Java;

/// <summary>
/// Represents a code repository which stores code information for <see cref="JavaParser"/>.
/// </summary>
public class JavaRepository : LspRepository
{
    /// <summary>
    /// Initializes a new instance of the <see cref="JavaRepository"/> class.
    /// </summary>
    /// <param name="documentProvider">An object that provides text for language server.</param>
    /// <param name="syntaxTree">The syntax tree for analizing code with <see cref="JavaParser"/>.</param>
    public JavaRepository(ILspDocumentProvider documentProvider, ISyntaxTree syntaxTree)
        : base(true, documentProvider, syntaxTree)
    {
    }

    /// <inheritdoc/>
    protected override string GetMarkedStringsText(Container<MarkedString>? strings)
    {
        // Hover text from the server is capped before display by both the marked-string path and
        // the markup path.
        return LimitDocumentationTextLength(base.GetMarkedStringsText(strings));
    }

    /// <inheritdoc/>
    protected override string GetMarkupHtml(string @string)
    {
        // Text is shortened before conversion to HTML so the cut never falls inside generated
        // markup.
        return base.GetMarkupHtml(PlainTextToHtml(LimitDocumentationTextLength(@string)));
    }

    private static string LimitDocumentationTextLength(string text)
    {
        // At most 500 characters are kept; a 700-character text becomes its first 500 characters
        // plus "...", 503 in total.
        if (text.Length <= 500)
            return text;
        return text[..500] + "...";
    }
}
