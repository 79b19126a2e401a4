using System;
using System.Drawing;
using Veldevik.Common;
using OmniSharp.Extensions.LanguageServer.Protocol.Client.Capabilities;
using OmniSharp.Extensions.LanguageServer.Protocol.Models;

namespace Veldevik.Syntax.Parsers.Lsp.Detail;

/// <summary>
/// Static methods for converting LSP client primitives.
/// </summary>
public static class LspPrimitivesHelper
{
    /// <summary>
    /// Converts LSP position to a point object.
    /// </summary>
    public static Point LspPositionToPoint(this Position value)
        => new(value.Character, value.Line);

    /// <summary>
    /// Converts point to LSP position object.
    /// </summary>
    public static Position PointToLspPosition(this Point value)
        => new(value.Y, value.X);

    /// <summary>
    /// Converts DiagnosticCode LSP object to string.
    /// </summary>
    public static string LspDiagnosticCodeToString(this DiagnosticCode value)
        => value.IsString
            ? value.String ?? throw new InvalidOperationException()
            : value.Long.ToString();

    /// <summary>
    /// Converts LSP range object to range object.
    /// </summary>
    public static IRange LspRangeToRange(this OmniSharp.Extensions.LanguageServer.Protocol.Models.Range value)
        => new Common.Range { StartPoint = LspPositionToPoint(value.Start), EndPoint = LspPositionToPoint(value.End) };

    /// <summary>
    /// Converts LSP location object to file range object.
    /// </summary>
    public static IFileRange LspLocationToFileRange(this Location value, string sourceText = "")
        => new FileRange(
            LspPositionToPoint(value.Range.Start),
            LspPositionToPoint(value.Range.End),
            value.Uri.GetFileSystemPath(),
            sourceText);

    /// <summary>
    /// Converts LSP folding range object to outline range object.
    /// </summary>
    public static IOutlineRange LspFoldingRangeToOutlineRange(this FoldingRange value)
        => new OutlineRange()
        {
            StartPoint = new Point(value.StartCharacter ?? 0, value.StartLine),
            EndPoint = new Point(value.EndCharacter ?? 0, value.EndLine),
            Visible = true,
            DisplayText = "...",
        };

    /// <summary>
    /// Converts LSP diagnostic severity object to error type object.
    /// </summary>
    public static SyntaxErrorType LspSeverityToErrorType(this DiagnosticSeverity severity)
    {
        // Information and Hint both map to Hint; any other value throws.
        return severity switch
        {
            DiagnosticSeverity.Error => SyntaxErrorType.Error,
            DiagnosticSeverity.Warning => SyntaxErrorType.Warning,
            DiagnosticSeverity.Information or DiagnosticSeverity.Hint => SyntaxErrorType.Hint,
            _ => throw new Exception(),
        };
    }

    /// <summary>
    /// Converts LSP location object to Symbol value.
    /// </summary>
    public static Common.SymbolLocation LspLocationToSymbolLocation(this LocationOrLocationLink value)
    {
        // Uses the start of Range; the end is dropped.
        if (value.IsLocation)
        {
            return new Common.SymbolLocation()
            {
                FileName = GetFileNameFromUri((value.Location ?? throw new InvalidOperationException()).Uri.ToUri()),
                Line = value.Location.Range.Start.Line,
                Column = value.Location.Range.Start.Character,
                Symbol = default,
            };
        }

        // Uses the start of TargetRange.
        if (value.IsLocationLink)
        {
            return new Common.SymbolLocation()
            {
                FileName = GetFileNameFromUri((value.LocationLink ?? throw new InvalidOperationException()).TargetUri
                    .ToUri()),
                Line = value.LocationLink.TargetRange.Start.Line,
                Column = value.LocationLink.TargetRange.Start.Character,
                Symbol = default,
            };
        }

        // Reached when neither form is set.
        throw new InvalidOperationException();
    }

    /// <summary>
    /// Takes only the URI path and decodes escapes, so "%20" becomes a space before separators are
    /// normalized.
    /// </summary>
    private static string GetFileNameFromUri(Uri value)
        => PathUtilities.NormalizePathSeparators(Uri.UnescapeDataString(value.AbsolutePath));
}
