using Newtonsoft.Json;
using OmniSharp.Extensions.LanguageServer.Protocol.Client;

namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// Format strings: each {0} is a ServerDeploymentMode or property name, and {1} in the mode
/// messages is a property name.
/// </summary>
internal static class ServerDeploymentErrorMessages
{
    public const string ServerNotFound = "LSP server was not found.";
    /// <summary>
    /// {0} is the ServerDeploymentOptions property that was set too late.
    /// </summary>
    public const string OptionSetWhenAlreadyConnectedToServer = "Setting ServerDeploymentOptions.{0} property is "
        + "allowed only before the connection to LSP server has been made. Please set this property earlier in the "
        + "initialization process.";
    public const string ServerPathMustBeNonEmpty = "In ServerDeploymentMode.{0} mode, "
        + "ServerDeploymentOptions.{1} must be set to a non-empty value.";
    public const string ServerDirectoryMustExist = "In ServerDeploymentMode.{0} mode, "
        + "ServerDeploymentOptions.{1} value must point to an existing directory.";
}

/// <summary>
/// Specifies LSP server deployment mode.
/// </summary>
public enum ServerDeploymentMode
{
    /// <summary>
    /// Server executable is located in one of the embedded directories.
    /// </summary>
    Embedded,

    /// <summary>
    /// Server executable is located in one of the system directories.
    /// </summary>
    System,

    /// <summary>
    /// Server executable location is provided by application.
    /// </summary>
    ApplicationDefined,
}
