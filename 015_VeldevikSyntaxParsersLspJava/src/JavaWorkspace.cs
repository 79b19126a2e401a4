namespace Veldevik.Syntax.Parsers.Lsp.Java;

/// <summary>
/// Workspace which is can be used to interact with text in <see cref="JavaParser"/> component.
/// </summary>
public class JavaWorkspace : LspWorkspace
{
    /// <summary>
    /// Null or empty means the base workspace root is used.
    /// </summary>
    private string? projectDirectory;

    /// <summary>
    /// Initializes a new instance of the <see cref="JavaWorkspace"/> class.
    /// </summary>
    public JavaWorkspace()
    {
        // Must be Application mode, since JavaServerLocator throws NotSupportedException for
        // embedded and system deployment.
        ServerDeploymentOptions.Mode = ServerDeploymentMode.ApplicationDefined;
    }

    /// <summary>
    /// Gets or sets the directory where JDT server may store information about Java project.
    /// </summary>
    public string? ProjectDirectory
    {
        get
        {
            return projectDirectory;
        }

        set
        {
            // Assigning the same value skips the costly server reset.
            if (projectDirectory == value)
                return;
            projectDirectory = value;
            // The server receives its workspace root only at start, so a new folder requires a
            // restart.
            ResetLanguageServer();
        }
    }

    /// <inheritdoc/>
    protected override object InitializationOptions => new
    {
        settings = new
        {
            java = new
            {
                completion = new
                {
                    showImportCompletion = true,
                },
            },
        },
    };

    /// <inheritdoc/>
    protected override string LanguageID => "java";

    /// <inheritdoc/>
    protected override string? WorkspaceRoot
    {
        get
        {
            // An empty string is treated like null and falls back to the base root.
            if (!string.IsNullOrEmpty(ProjectDirectory))
                return ProjectDirectory;
            return base.WorkspaceRoot;
        }
    }

    /// <inheritdoc/>
    protected override ServerLocator CreateServerLocator()
    {
        return new JavaServerLocator();
    }
}
