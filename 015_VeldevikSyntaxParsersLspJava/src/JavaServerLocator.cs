using System;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace Veldevik.Syntax.Parsers.Lsp.Java;

/// <summary>
/// Represents methods for locating LSP server for Java.
/// </summary>
public class JavaServerLocator : ServerLocator
{
    /// <inheritdoc/>
    protected override ProcessStartInfo? DeployEmbeddedServer(string targetDirectory)
    {
        // Only an application-supplied server folder is supported; JavaWorkspace selects that mode
        // in its constructor.
        throw new NotSupportedException(ErrorMessages.EmbeddedDeploymentNotSupported);
    }

    /// <inheritdoc/>
    protected override ProcessStartInfo? LocateSystemServer()
    {
        throw new NotSupportedException(ErrorMessages.SystemDeploymentNotSupported);
    }

    /// <inheritdoc/>
    protected override ProcessStartInfo? LocateApplicationDefinedServer(
        string applicationDefinedServerDirectory)
    {
        return GetProcessStartInfo(applicationDefinedServerDirectory);
    }

    /// <summary>
    /// Finds the name of a launcher jar to be passed to JVM in order to start Eclipse Java server.
    /// </summary>
    /// <param name="serverDirectory">The directory with the <see cref="JavaParser"/> LSP server files.</param>
    /// <returns>The name of the jar file in the <paramref name="serverDirectory"/>.</returns>
    protected virtual string FindJarFile(string serverDirectory)
    {
        // The launcher jar is looked up in the "plugins" subfolder of the server folder.
        string point = Path.Combine(serverDirectory, "plugins");
        DirectoryInfo d = new (point);
        // Throws DirectoryNotFoundException if the plugins folder does not exist.
        var files = d.GetFiles("org.eclipse.equinox.launcher_*.jar");
        // With several matching launcher jars, the first returned by the file system is used.
        FileInfo? result = files.FirstOrDefault();
        if (result is not null)
            return Path.GetFileName(result.FullName);
        // An empty name yields a "-jar ./plugins/" argument that points at the folder itself.
        return string.Empty;
    }

    /// <summary>
    /// Gets a <see cref="ProcessStartInfo"/> immutable structure which is can be used to start LSP
    /// server for Java language.
    /// </summary>
    /// <param name="serverDirectory">The directory with the <see cref="JavaParser"/> LSP server files.</param>
    /// <returns>
    /// A <see cref="ProcessStartInfo"/> immutable structure which is can be used
    /// to start LSP server for Java language.
    /// </returns>
    /// <exception cref="InvalidOperationException"><c>java</c> command was not found.</exception>
    protected virtual ProcessStartInfo GetProcessStartInfo(string serverDirectory)
    {
        // Checked up front so a missing Java runtime gives a clear message instead of a failed
        // process start.
        var javaPath = Common.CommandLinePathResolver.TryGetFullPathForCommand("java");
        if (javaPath is null)
        {
            throw new InvalidOperationException(
                "'java' command not found on PATH. Java 11 or later is requred for the LSP server to work.");
        }

        var jarFile = FindJarFile(serverDirectory);

        // The jar and configuration paths are relative, so they only resolve because
        // WorkingDirectory is set to the server folder below.
        var @params =
            "-Declipse.application=org.eclipse.jdt.ls.core.id1 -Dosgi.bundles.defaultStartLevel=4 " +
            "-Declipse.product=org.eclipse.jdt.ls.core.product -Dlog.level=ALL -noverify -Xmx1G " +
            "-jar ./plugins/" + jarFile + " " +
            " -configuration ./config_win --add-modules=ALL-SYSTEM --add-opens java.base/java.util=ALL-UNNAMED " +
            "--add-opens java.base/java.lang=ALL-UNNAMED";

        return new ProcessStartInfo("java", @params)
        {
            WorkingDirectory = serverDirectory,
        };
    }
}
