namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// Provides access to <see cref="LspDocument"/> property.
/// </summary>
public interface ILspDocumentProvider
{
    /// <summary>
    /// Gets the associated <see cref="LspDocument"/> object.
    /// </summary>
    LspDocument Document { get; }
}
