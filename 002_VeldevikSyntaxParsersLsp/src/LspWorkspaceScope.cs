using System;

namespace Veldevik.Syntax.Parsers.Lsp;

/// <summary>
/// This class can be used when several LSP parsers should use same workspace.
/// </summary>
public class LspWorkspaceScope
{
    /// <summary>
    /// Initializes a new <see cref="LspWorkspaceScope"/> object.
    /// </summary>
    public LspWorkspaceScope()
    {
    }

    /// <summary>
    /// Initializes a new <see cref="LspWorkspaceScope"/> object.
    /// </summary>
    /// <param name="workspaceInitializer">
    /// Must initialize <see cref="LspWorkspace"/> when workspace has been changed.
    /// </param>
    public LspWorkspaceScope(Action<LspWorkspace> workspaceInitializer)
    {
        WorkspaceInitializer = workspaceInitializer;
    }

    /// <summary>
    /// Null when the parameterless constructor was used.
    /// </summary>
    internal Action<LspWorkspace>? WorkspaceInitializer { get; }

    /// <summary>
    /// Parsers sharing this scope use the workspace stored here.
    /// </summary>
    internal LspWorkspace? Workspace { get; set; }
}
