/*
 * Holds fixed error text for the Java LSP parser; the locator throws both deployment messages as
 * they are, while the others carry a {0} slot for composite formatting.
 */
namespace Veldevik.Syntax.Parsers.Lsp.Java;

internal static class ErrorMessages
{
    /// <summary>
    /// {0} receives the location where the server was sought.
    /// </summary>
    public const string ServerNotFound =
        "LSP server was not found at '{0}'.";

    public const string EmbeddedDeploymentNotSupported =
        "Embedded deployment is not supported by JavaParser. Please use Veldevik.Syntax.Parsers.Java.Embedded.JavaParserEmbedded instead.";

    public const string SystemDeploymentNotSupported =
        "System deployment is not supported by JavaParser.";

    /// <summary>
    /// {0} appears twice, so one supplied name fills both spots.
    /// </summary>
    public const string CallingMethodAfterServerConnectedNotAllowed =
        "Calling {0}() after the LSP server connection is made is not allowed. Please call JavaParser.{0} earlier in the initialization process (for example, in your Form constructor).";

    /// <summary>
    /// As above, one property name fills both {0} slots.
    /// </summary>
    public const string SettingPropertyAfterServerConnectedNotAllowed =
        "Setting {0}() after the LSP server connection is made is not allowed. Please set JavaParser.{0} earlier in the initialization process (for example, in your Form constructor).";
}
