/*
 * Turns deployment options into a ProcessStartInfo for launching the LSP server.
 * GetServerStartInfo calls GetServerExecutablePathCore, which switches on Mode and delegates to
 * one of three abstract hooks that a subclass implements. These cover an embedded deployment, a
 * system-installed server, or a server in an application-defined directory that
 * ValidateApplicationDefinedServerDirectory checks first.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace Veldevik.Syntax.Parsers.Lsp;

public abstract class ServerLocator
{
    protected abstract ProcessStartInfo DeployEmbeddedServer(
        string? targetDirectory);

    protected abstract ProcessStartInfo LocateSystemServer();

    protected abstract ProcessStartInfo LocateApplicationDefinedServer(
        string applicationDefinedServerDirectory);

    /// <summary>
    /// Depending on <see cref="ServerDeploymentOptions.Mode"/>,
    /// chooses one of the server deployment and location methods,
    /// and returns an executable path.
    /// </summary>
    public virtual ProcessStartInfo GetServerStartInfo(
        ServerDeploymentOptions options)
    {
        var result = GetServerExecutablePathCore(options);
        // The abstract hooks return non-nullable values, but an override of the core method may
        // return null. This check turns that into an exception, so callers either get a value or
        // an exception.
        if (result == null)
            throw new InvalidOperationException();
        return result;
    }

    protected virtual ProcessStartInfo? GetServerExecutablePathCore(
        ServerDeploymentOptions options)
    {
        switch (options.Mode)
        {
            case ServerDeploymentMode.Embedded:
                return DeployEmbeddedServer(options.EmbeddedDeploymentTargetDirectory);

            case ServerDeploymentMode.System:
                return LocateSystemServer();

            // A null directory throws here, without a message, before validation runs; an empty
            // string reaches the validator, which throws with a descriptive message.
            case ServerDeploymentMode.ApplicationDefined:

            // in ApplicationDefined mode, ApplicationDefinedServerDirectory
            // non-empty and a directory must be provided
                return LocateApplicationDefinedServer(ValidateApplicationDefinedServerDirectory(
                    options.ApplicationDefinedServerDirectory
                    ?? throw new InvalidOperationException()));

            // Reached only for values outside the three named modes, such as an integer cast to
            // the enum.
            default:
                throw new InvalidOperationException();
        }
    }

    protected virtual string ValidateApplicationDefinedServerDirectory(string path)
    {
        if (string.IsNullOrEmpty(path))
        {
            throw new InvalidOperationException(
                $"In {nameof(ServerDeploymentMode)}.{nameof(ServerDeploymentMode.ApplicationDefined)} mode, " +
                $"{nameof(ServerDeploymentOptions)}.{nameof(ServerDeploymentOptions.ApplicationDefinedServerDirectory)} " +
                $"must be set to a non-empty value.");
        }

        // Existence is checked once, when the call is made. The path is returned unchanged so the
        // check can wrap the argument inline.
        if (!Directory.Exists(path))
        {
            throw new DirectoryNotFoundException(
                $"In {nameof(ServerDeploymentMode)}.{nameof(ServerDeploymentMode.ApplicationDefined)} mode, " +
                $"{nameof(ServerDeploymentOptions)}.{nameof(ServerDeploymentOptions.ApplicationDefinedServerDirectory)} value " +
                $"must point to an existing directory.");
        }

        return path;
    }
}
