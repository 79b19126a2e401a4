using Veldevik.Common.Projects;

namespace Veldevik.Editor.Common;

/// <summary>
/// Provides information about supported project type and language options.
/// </summary>
public static class ProjectTypes
{
    /// <summary>
    /// Gets supported project types.
    /// </summary>
    /// <remarks>
    /// Do not forget to modify <see cref="ProjectItems"/> when changing this value.
    /// </remarks>
    public static string[] SupportedProjectTypes = new string[]
    {
        "BlankProject",
        "ConsoleApp",
        "ClassLibrary",
        "WindowsFormsApp",
        "WPFApp",
    };

    /// <summary>
    /// Gets the list of supported project languages.
    /// </summary>
    public static string[] SupportedLanguages = new string[]
    {
        "C#",
        "Visual Basic",
        "TypeScript",
        "JavaScript",
    };

    /// <summary>
    /// Gets the project creation data for all supported project options.
    /// </summary>
    public static ProjectCreationData[] ProjectItems = new ProjectCreationData[]
    {
        new ProjectCreationData(string.Empty, "BlankProject", "Project", string.Empty, "Blank Project", "{0}\\Project1"),
        new ProjectCreationData(string.Empty, "ConsoleApp", "ConsoleApp", string.Empty, "Console App", "{0}\\ConsoleApp1"),
        new ProjectCreationData(string.Empty, "ClassLibrary", "ClassLibrary", string.Empty, "Class Library", "{0}\\ClassLibrary1"),
        new ProjectCreationData(string.Empty, "WindowsFormsApp", "WindowsFormsApp", string.Empty, "Windows Forms App", "{0}\\WindowsFormsApp1"),
        new ProjectCreationData(string.Empty, "WPFApp", "WpfApp", string.Empty, "WPF App", "{0}\\WpfApp1"),
        new ProjectCreationData(string.Empty, "WindowsApp", "WindowsApp", string.Empty, "Windows App", "{0}\\WindowsApp1")
    };
}
