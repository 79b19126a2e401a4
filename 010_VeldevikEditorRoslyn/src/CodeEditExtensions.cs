using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;

using Microsoft.CodeAnalysis;

using Veldevik.Common.DotNet.Projects;
using Veldevik.Common.Projects.DotNet;
using Veldevik.Common.DotNet.DefaultAssemblies;
using Veldevik.Editor.Common;
using Veldevik.Editor;

using Veldevik.Syntax;
using Veldevik.Syntax.Parsers.Roslyn;
using Veldevik.Syntax.Parsers.Roslyn.CodeCompletion;
using Veldevik.Syntax.Parsers.XAML;

using Veldevik.Common;
using Veldevik.Common.Projects;

namespace Veldevik.Editor.Roslyn;

/// <summary>
/// Various roslyn code edition extensions.
/// </summary>
public static class CodeEditExtensions
{
    /// <summary>
    /// Initializes static members of the <see cref="CodeEditExtensions"/> class.
    /// </summary>
    static CodeEditExtensions()
    {
        // The static constructor fills the extension-to-parser map the first time any member of
        // this class is touched, which is why the empty InitSyntax methods are enough to make
        // these parsers available. Keys include the leading dot and are matched as written here.
        ScriptCodeEdit.Parsers[".cs"] = typeof(CsParser);
        // Script extensions get their own parser types so that they bind to the script solutions
        // rather than the regular ones, keeping script documents apart from project code.
        ScriptCodeEdit.Parsers[".csx"] = typeof(CsScriptParser);
        ScriptCodeEdit.Parsers[".vb"] = typeof(VbParser);
        ScriptCodeEdit.Parsers[".vbx"] = typeof(VbScriptParser);
        ScriptCodeEdit.Parsers[".xaml"] = typeof(XAMLParser);
    }

    /// <summary>
    /// Occurs when an assembly resolve is requested.
    /// </summary>
    public static event EventHandler<ResolveReferenceEventArgs>? ReferenceResolve;

    /// <summary>
    /// This method does nothing. It also exists to prevent Roslyn reference from being eliminated when a designer is built.
    /// </summary>
    public static void InitSyntax()
    {
    }

    /// <summary>
    /// This method does nothing. Prevents Roslyn reference from being eliminated when a designer is built.
    /// </summary>
    public static void InitSyntax(this IScriptEdit edit)
    {
    }

    /// <summary>
    /// Gets a current document of the <paramref name="edit"/>.
    /// </summary>
    /// <param name="edit">A focused edit.</param>
    /// <returns>Current document of the <paramref name="edit"/>.</returns>
    /// <remarks>
    /// This method returns <see cref="Document"/> object as <see langword="object"/>.
    /// because .NET 4.0 does not have <c>dynamic</c> type.
    /// </remarks>
    public static object? Document(this IScriptEdit edit)
    {
        // A non-ScriptCodeEdit edit, or a lexer that is not a RoslynParser, yields null here
        // rather than throwing, so callers must handle a null document.
        var scriptEdit = edit as ScriptCodeEdit;
        var repository = (scriptEdit?.Lexer as RoslynParser)?.Repository;
        return repository?.Document;
    }

    /// <summary>
    /// Opens the project in e particular file extension solution.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="project">The project to open.</param>
    public static void OpenProject(string extension, DotNetProject project)
    {
        // The project has to exist in the solution before files, conditionals, namespaces or
        // references are added, because each of those later calls looks the project up by name and
        // silently does nothing if it is missing.
        OpenProject(extension, project.ProjectName, project.ProjectFileName);
        if (project.Files.Count > 0)
        {
            RegisterCode(extension, project.Files.ToArray(), project.ProjectName);
        }

        // VB projects expose MyType as a conditional symbol, for example MyType "WindowsForms"
        // becomes the single conditional "_MyType=WindowsForms".
        if (!string.IsNullOrEmpty(project.MyType))
        {
            SetConditionals(extension, project.ProjectName, new[] { $"_MyType={project.MyType}" });
        }

        if (project.ImportedNamespaces.Count > 0)
        {
            RegisterNamespaces(extension, project.ImportedNamespaces.ToArray(), project.ProjectName, project.RootNamespace);
        }

        // Explicit, automatic and framework references are merged into one list and duplicates are
        // dropped, so the same assembly named by two sources is registered once.
        var paths = project.References.Concat(project.AutoReferences).Select(x => x.FullName)
            .Concat(project.FrameworkReferences.SelectMany(x => x.Assemblies).Select(x => x.HintPath)).Distinct()
            .ToArray();
        // Paths that cannot be resolved are left to this call; whatever it returns is passed on as
        // is.
        var references = project.TryResolveAbsolutePaths(paths);

        // Passing null for technology and false for keepExisting means the environment is detected
        // from the references and the project's existing reference list is replaced, not extended.
        RegisterAssemblies(extension, references.ToArray(), null, false, project.ProjectName, project.TargetFramework);
    }

    /// <summary>
    /// Opens the project in e particular file extension solution.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="projectName">The project name.</param>
    /// <param name="projectPath">The project path.</param>
    public static void OpenProject(string extension, string projectName, string projectPath)
    {
        // An extension without a solution, such as ".xaml", makes every solution-based method here
        // return without effect.
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = solution.GetProject(projectName);
        // Adding only when the name is absent makes repeated opens of the same project harmless.
        if (project is null)
            solution.AddProject(projectName, projectPath);
    }

    /// <summary>
    /// Sets project conditionals.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="projectName">The project name.</param>
    /// <param name="conditionals">The project conditionals.</param>
    public static void SetConditionals(string extension, string projectName, string[] conditionals)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;
        var project = solution.GetProject(projectName);
        if (project == null)
            return;
        solution.SetProjectConditionals(conditionals, project.Id);
    }

    /// <summary>
    /// Closes the project within e particular file extension solution.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="projectName">The project name.</param>
    /// <returns><see langword="true"/> if a project was closed, otherwise <see langword="false"/>.</returns>
    /// <remarks>
    /// Script projects cannot be closed and this method will return <see langword="false"/>.
    /// </remarks>
    public static bool CloseProject(string extension, string projectName)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return false;
        var project = solution.GetProject(projectName);
        // The solution's own project is the script project, which is never removed, so closing it
        // reports false.
        if (project == null || project.Id == solution.ProjectId)
            return false;
        return solution.RemoveProject(project.Id);
    }

    /// <summary>
    /// Registers the code for use in completion engine. You must also call <see cref="RegisterAssemblies(string, string[], TechnologyEnvironment?, bool, string?, TargetFramework?)"/> to use it.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="files">A collection of absolute path file names with code to register.</param>
    /// <param name="projectName">A project name.</param>
    public static void RegisterCode(string extension, string[] files, string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        // An empty or null project name, or a name not found, gives a null project id, which the
        // solution treats as its default project.
        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;

        solution.RegisterCodeFiles(files, project?.Id);
    }

    /// <summary>
    /// Registers the code for use in completion engine. You must also call <see cref="RegisterAssemblies(string, string[], TechnologyEnvironment?, bool, string?, TargetFramework?)"/> to use it.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="fileName">File name for this piece of code to register.</param>
    /// <param name="text">The code to register.</param>
    /// <param name="projectName">A project name.</param>
    public static void RegisterCode(string extension, string fileName, string text, string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;

        solution.RegisterCode(fileName, text, project?.Id);
    }

    /// <summary>
    /// Replaces an existing code.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="fileName">File name for this piece of code to replace.</param>
    /// <param name="text">The code to replace.</param>
    /// <param name="projectName">The project name.</param>
    /// <remarks>
    /// You must alto call <see cref="RegisterAssemblies(string, string[], TechnologyEnvironment?, bool, string?, TargetFramework?)"/> to use it.
    /// </remarks>
    public static void ReplaceCodeFile(string extension, string fileName, string text, string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;

        solution.ReplaceCodeFile(fileName, text, project?.Id);
    }

    /// <summary>
    /// Detects a technology environment based on the reference list.
    /// </summary>
    /// <param name="references">Reference file list.</param>
    /// <returns>The target technology environment.</returns>
    public static TechnologyEnvironment DetectTechnologyEnvironmentFromReferences(string[] references)
    {
        bool HaveReference(string reference)
        {
            // Only the file name part is compared, ignoring case, and it must equal the given name
            // exactly, so a reference such as "System.Drawing.dll" with its extension does not
            // match "System.Drawing".
            return references.Any(ad => Path.GetFileName(ad)
                .Equals(reference, StringComparison.OrdinalIgnoreCase));
        }

        // System.Drawing alone is treated as a Windows Forms signal.
        bool useWinForms = HaveReference("System.Windows.Forms") || HaveReference("System.Drawing");
            bool useWPF = HaveReference("PresentationCore");

        // Both Windows Forms and WPF present gives Multi; neither gives plain DotNet.
        if (useWinForms && useWPF)
            return TechnologyEnvironment.Multi;
        else
        {
            if (useWinForms)
                return TechnologyEnvironment.WinForms;
            else
            {
                if (useWPF)
                    return TechnologyEnvironment.WPF;
                else
                    return TechnologyEnvironment.DotNet;
            }
        }
    }

    /// <summary>
    /// Registers specified assemblies to be used in a code completion engine when user return references for the target file extension solution.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="references">List of assemblies to register.</param>
    /// <param name="technology">Default assemblies to be used, includes these assemblies to the <paramref name="references"/> list.</param>
    /// <param name="keepExisting">
    /// If <see langword="true"/> keeps all references that are already in the solution, otherwise <paramref name="references"/> become the only reference list.
    /// </param>
    /// <param name="projectName">Project name.</param>
    /// <param name="targetFramework">Target .Net framework or <see langword="null"/> if not.</param>
    public static void RegisterAssemblies(
        string extension,
        string[] references,
        TechnologyEnvironment? technology = null,
        bool keepExisting = false,
        string? projectName = null,
        TargetFramework? targetFramework = null)
    {
        // A null list returns before any lookup, whereas an empty list still resets the default
        // assemblies.
        if (references == null)
            return;

        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        // Detection runs only when the caller gives no technology or framework; an explicit value
        // always wins.
        technology ??= DetectTechnologyEnvironmentFromReferences(references);

        targetFramework ??= DetectTargetFrameworkFromReferences(references);

        // Default assemblies are set first and the given references added afterwards, so with
        // keepExisting false the result is the defaults plus these references.
        solution
            .WithDefaultAssemblies(technology.Value, keepExisting, projectId, targetFramework, false)
            .RegisterAssemblies(references, projectId, targetFramework);
    }

    /// <summary>
    /// Detects a target .Net framework based on the reference list.
    /// </summary>
    /// <param name="references">Reference file list.</param>
    /// <returns>The target technology environment.</returns>
    public static TargetFramework? DetectTargetFrameworkFromReferences(string[] references)
    {
        // The first reference recognised as a .NET Core one decides the framework; later ones are
        // not checked. With none found the result is null.
        foreach (string reference in references)
        {
            if (DotNetCoreReferencesDetector.IsDotNetCoreReference(reference, out Version? version))
            {
                return new TargetFramework(version, true, null);
            }
        }

        return null;
    }

    /// <summary>
    /// Registers specified project references to be used in a code completion engine when user return references for the target file extension solution.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="projectReferences">List of project assemblies to register.</param>
    /// <param name="projectName">Project name.</param>
    public static void RegisterProjectReferences(
        string extension,
        string[] projectReferences,
        string? projectName = null)
    {
        if (projectReferences == null)
            return;

        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        solution.RegisterProjectReferences(projectReferences, projectId);
    }

    /// <summary>
    /// Unregisters the assemblies such that they will not be used when user requests assembly references for the target file extension solution.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="technology">Which assemblies to unregister. If <see cref="TechnologyEnvironment.Multi"/> unregister all assemblies.</param>
    /// <param name="projectName">Project name.</param>
    public static void UnregisterAssemblies(string extension, TechnologyEnvironment technology = TechnologyEnvironment.WinForms, string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        // Setting the defaults with keepExisting false replaces the reference list with just the
        // defaults for the given technology, which is how the unregistering happens.
        solution
            .WithDefaultAssemblies(technology, false, projectId, null, false);
    }

    /// <summary>
    /// Unregisters all project references.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="projectName">Project name.</param>
    public static void UnregisterProjectReferences(string extension, string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        // A null list is passed to mean every project reference.
        solution
            .UnregisterProjectReferences(null, projectId);
    }

    /// <summary>
    /// Unregisters specified project references.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="projectReferences">Project references for unregister.</param>
    /// <param name="projectName">Project name.</param>
    public static void UnregisterProjectReferences(
        string extension,
        string[] projectReferences,
        string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        solution
            .UnregisterProjectReferences(projectReferences, projectId);
    }

    /// <summary>
    /// Unregisters the code files for use in code completion engine.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="files">A collections of absolute path file name with code for unregister.</param>
    /// <param name="projectName">Project name.</param>
    public static void UnregisterCode(string extension, string[] files, string? projectName = null)
    {
        var solution = GetSolution(extension);
        if (solution is null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        solution
            .UnregisterCodeFiles(files, projectId);
    }

    /// <summary>
    /// Registers an assembly such that it will be used when user requests assembly reference
    /// for the target file extension solution.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="reference">An absolute path to an assembly file to register, registration will be ignored if such file not found.</param>
    /// <remarks>
    /// Additional assemblies needed for completion engine (like .Net default assemblies or references like System.Windows.Forms or System.Drawing.dll)
    /// is automatically set when the file extension dictates so (ex. a .cs file will automatically add .Net assemblies, a .vb file will add
    /// .Net assemblies and System.dll). A completion engine method <see cref="RegisterDefaultAssemblies"/> exists to register assemblies such as System.Drawing.dll
    /// for a .cs file as part of a winform application that uses System.Drawing.dll, or a .vb file that uses WPF and needs to add registration to .Net assemblies.
    /// You may register assemblies needed for your target platform, even if they don't exists at the time of registration.
    /// </remarks>
    public static void RegisterAssembly(this IScriptEdit edit, string reference)
    {
        var scriptEdit = edit as ScriptCodeEdit;
        var repository = (scriptEdit?.Lexer as RoslynParser)?.Repository;
        if (repository is not null)
        {
            var reg = repository.RegisterAssembly(reference);
            // The event is raised only when the repository could not register the path itself.
            if (!reg && edit.OnResolveReference(reference, out string? assemblyLocation, out byte[]? assemblyImage))
            {
                // An in-memory image takes precedence over a file location when the handler
                // supplies both.
                if (assemblyImage is not null)
                    repository.AddImageReference(assemblyImage);
                else
                {
                    if (!string.IsNullOrEmpty(assemblyLocation))
                        repository.AddFileReference(assemblyLocation);
                }
            }
        }
    }

    /// <summary>
    /// Unregisters an assembly so that it will not be used when user request assembly reference for the target file extension solution.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="reference">An absolute path to an assembly file to unregister, will be ignored if nonexistent.</param>
    public static void UnregisterAssembly(this IScriptEdit edit, string reference)
    {
        var scriptEdit = edit as ScriptCodeEdit;
        var repository = (scriptEdit?.Lexer as RoslynParser)?.Repository;
        if (repository is not null)
            repository.UnregisterAssembly(reference);
    }

    /// <summary>
    /// Registers multiple assemblies such that they will be used when user request assembly references for the target file extension repository.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="references">List of references of full-qualified paths to assemblies to be registered, ignored if the file is not found.</param>
    public static void RegisterAssemblies(this IScriptEdit edit, string[] references)
    {
        if (references == null)
            return;

        var scriptEdit = edit as ScriptCodeEdit;
        var repository = (scriptEdit?.Lexer as RoslynParser)?.Repository;
        if (repository == null)
            return;

        repository.RegisterAssemblies(references);
    }

    /// <summary>
    /// Unregisters multiple assemblies such that they will not be used when user requests assembly references
    /// for the target file extension solution.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="assemblies">List of references of full-qualified paths to assemblies to be unregistered, ignored if the file is not found.</param>
    public static void UnregisterAssemblies(this IScriptEdit edit, string[] assemblies)
    {
        if (assemblies == null)
            return;

        var scriptEdit = edit as ScriptCodeEdit;
        var repository = (scriptEdit?.Lexer as RoslynParser)?.Repository;
        if (repository == null)
            return;

        repository.UnregisterAssemblies(assemblies);
    }

    /// <summary>
    /// Registers namespaces for options.
    /// </summary>
    /// <param name="extension">File extension, including first dot.</param>
    /// <param name="namespaces">List of global imports for the whole solution.</param>
    /// <param name="projectName">Project name.</param>
    /// <param name="rootNamespace">Project root namespace.</param>
    /// <remarks>
    /// For C#, these are considered as "using" namespaces. For VB, these are considered global namespaces defined in project properties.
    /// Imports are component namespaces that can be extracted for a code analysis.
    /// </remarks>
    public static void RegisterNamespaces(string extension, string[] namespaces, string? projectName = null, string? rootNamespace = null)
    {
        if (namespaces == null)
            return;

        var solution = GetSolution(extension);
        if (solution == null)
            return;

        var project = !string.IsNullOrEmpty(projectName) ? solution.GetProject(projectName) : null;
        var projectId = project?.Id;

        solution.RegisterNamespaces(namespaces, projectId, rootNamespace);
    }

    /// <summary>
    /// Registers namespaces for options.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="namespaces">List of global imports for the whole solution.</param>
    /// <param name="rootNamespace">Project root namespace.</param>
    /// <remarks>
    /// For C#, these are considered as "using" namespaces. For VB, these are considered global namespaces defined in project properties.
    /// Imports are component namespaces that can be extracted for a code analysis.
    /// </remarks>
    public static void RegisterNamespaces(this IScriptEdit edit, string[] namespaces, string? rootNamespace = null)
    {
        if (namespaces == null)
            return;

        var scriptEdit = edit as ScriptCodeEdit;
        if (scriptEdit?.Lexer is RoslynParser roslynParser)
        {
            roslynParser.Repository.RegisterNamespaces(namespaces, rootNamespace);
        }
    }

    /// <summary>
    /// Registers default assemblies based on the <see cref="TechnologyEnvironment"/> for the target file extension solution.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="technology">Target platform.</param>
    /// <param name="keepExisting">Remove existing assemblies if <see langword="false"/>, otherwise keep existing.</param>
    /// <remarks>
    /// Defaults include .Net assemblies which are by default, already added with <see cref="RegisterAssemblies(IScriptEdit,string[])"/>.
    /// Registering multiple assemblies replaces all assemblies, except P2P reference assemblies.
    /// </remarks>
    public static void RegisterDefaultAssemblies(this IScriptEdit edit, TechnologyEnvironment technology = TechnologyEnvironment.WinForms, bool keepExisting = false)
    {
        var scriptEdit = edit as ScriptCodeEdit;
        if (scriptEdit?.Lexer is RoslynParser roslynParser)
        {
            roslynParser.Repository.RegisterDefaultAssemblies(technology, keepExisting, false);
        }
    }

    /// <summary>
    /// Registers code for use in code analysis.
    /// You must also call <see cref="RegisterAssemblies(IScriptEdit, string[])"/> to use it.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="fileName">File name for this piece of code.</param>
    /// <param name="text">The source code.</param>
    public static void RegisterCode(this IScriptEdit edit, string fileName, string text)
    {
        var scriptEdit = edit as ScriptCodeEdit;
        if (scriptEdit?.Lexer is RoslynParser roslynParser)
        {
            roslynParser.Repository.AddDocument(fileName, text);
        }
    }

    /// <summary>
    /// Unregister code that takes part in code analysis.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    /// <param name="fileName">File name for this piece of code.</param>
    public static void UnregisterCode(this IScriptEdit edit, string fileName)
    {
        var scriptEdit = edit as ScriptCodeEdit;
        if (scriptEdit?.Lexer is RoslynParser roslynParser)
        {
            roslynParser.Repository.RemoveDocument(fileName);
        }
    }

    /// <summary>
    /// Rescan the source code again. Note that it will ignore the <see cref="Common.SyntaxParser.LineCommentStart"/>,
    /// <see cref="Common.SyntaxParser.BlockCommentStart"/> and <see cref="Common.SyntaxParser.BlockCommentEnd"/>.
    /// if still enabled, you need to remove the text that should not be processed outside modifying the source text.
    /// </summary>
    /// <param name="edit">Current edit.</param>
    public static void Rescan(this IScriptEdit edit)
    {
        var scriptEdit = edit as ScriptCodeEdit;
        if (scriptEdit?.Lexer is ISyntaxParser syntaxParser)
            syntaxParser.ReparseText();
    }

    /// <summary>
    /// Sets <see cref="ISyntaxParser.FileName"/> and <see cref="RoslynParser.ProjectName"/> of the <paramref name="edit"/>.
    /// Sets <see cref="ISyntaxParser.ScriptSearchPaths"/> if <paramref name="fileName"/> extension is <c>.csx</c> or <c>.vbx</c>.
    /// </summary>
    /// <param name="edit">The edit from which to get the parser.</param>
    /// <param name="fileName">A file name.</param>
    /// <param name="projectName">An associated project name.</param>
    public static void SetFileNameAndProject(this IScriptEdit edit, string fileName, string projectName)
    {
        edit.FileName = fileName;
        var scriptEdit = edit as ScriptCodeEdit;
        if (scriptEdit?.Lexer is RoslynParser roslynParser)
        {
            roslynParser.ProjectName = projectName;
            var solution = roslynParser.Repository.Solution;
            if (solution != null)
            {
                // Case is ignored when checking the extension, so ".CSX" also sets the search
                // paths.
                switch (Path.GetExtension(fileName).ToLower())
                {
                    case ".csx":
                    case ".vbx":
                        // Script files resolve relative loads from their own directory, and this
                        // replaces any previous search paths for the whole script solution.
                        solution.ScriptSearchPaths = new string[] { Path.GetDirectoryName(fileName) };
                        break;
                }
            }

            // The reparse picks up the new file name, project and search paths; without it the
            // parser keeps its old state.
            roslynParser.ReparseText();
        }
    }

    private static IRoslynSolution? GetSolution(string extension)
    {
        // Extension matching ignores case; anything other than the four script languages yields
        // null.
        switch (extension.ToLower())
        {
            case ".cs":
                return CsSolution.DefaultSolution;
            case ".vb":
                return VbSolution.DefaultSolution;
            case ".csx":
                return CsSolution.DefaultScriptSolution;
            case ".vbx":
                return VbSolution.DefaultScriptSolution;
            default:
                return null;
        }
    }

    private static bool OnResolveReference(
        this IScriptEdit edit,
        string reference,
        out string? assemblyLocation,
        out byte[]? assemblyImage)
    {
        assemblyLocation = null;
        assemblyImage = null;
        if (ReferenceResolve != null)
        {
            ResolveReferenceEventArgs args = new(reference);
            // Each handler may set Handled; the location and image are read only after all
            // handlers have run.
            ReferenceResolve?.Invoke(edit, args);
            if (args.Handled)
            {
                assemblyLocation = args.AssemblyLocation;
                assemblyImage = args.AssemblyImage;
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Represents the c# script parser.
    /// </summary>
    public class CsScriptParser : CsParser
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CsScriptParser"/> class.
        /// </summary>
        public CsScriptParser()
            : base(CsSolution.DefaultScriptSolution)
        {
        }
    }

    /// <summary>
    /// Represents the vb script parser.
    /// </summary>
    public class VbScriptParser : VbParser
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="VbScriptParser"/> class.
        /// </summary>
        public VbScriptParser()
            : base(VbSolution.DefaultScriptSolution)
        {
        }
    }
}
