/*
 * Wraps a Roslyn AdhocWorkspace that holds the projects, documents, metadata references and parse
 * options used for code completion, and creates it lazily the first time a member calls
 * EnsureWorkspaceCreated. Every change builds a new immutable Solution from the current one and
 * goes through ApplySolutionChanges, which retries until the workspace accepts the change. Callers
 * group edits between BeginUpdate and EndUpdate. The shared updateCount stops Update from raising
 * the notification event until the outermost EndUpdate brings the count back to zero. Project
 * creation, parse options, compilation options and script-reference detection are virtual hooks
 * that return null or false in this class.
 */
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Reflection;

using Veldevik.Common;
using Veldevik.Common.DotNet.DefaultAssemblies;
using Veldevik.Common.DotNet.Projects;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Host;
using Microsoft.CodeAnalysis.Host.Mef;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Syntax.Parsers.Roslyn.CodeCompletion
{
    /// <summary>
    /// Represents solution in Rosselyn Workspace.
    /// </summary>
    public class RoslynSolution : IRoslynSolution
    {
        /// <summary>
        /// Cache for metadata references.
        /// </summary>
        private static IDictionary<string,
            IEnumerable<MetadataReference>> metaDataRefernces =
            new Dictionary<string, IEnumerable<MetadataReference>>();

        /// <summary>
        /// Passed to AssemblyReferenceResolver as its base directory. InitWorkspace overwrites it
        /// with the application base directory, so a value set through BaseDirectory before the
        /// workspace exists is replaced on first access.
        /// </summary>
        private string baseDirectory;
        private string frameworkPath;
        /// <summary>
        /// Nesting depth shared by BeginUpdate/EndUpdate and DisableUpdate/EnableUpdate. Update
        /// raises the event only while it is zero.
        /// </summary>
        private int updateCount;
        /// <summary>
        /// Searched by ResolveAssemblyName. The FrameworkPath setter refills it, and so does
        /// InitWorkspace, with the framework folder and its WPF subfolder.
        /// </summary>
        private string[] assemblySearchPaths = Array.Empty<string>();
        private string[] scriptSearchPaths = Array.Empty<string>();
        private string[] conditionals = Array.Empty<string>();
        /// <summary>
        /// Stays null until InitWorkspace succeeds, and becomes null again after Dispose, which
        /// lets the next access build a fresh workspace.
        /// </summary>
        private Workspace? workspace;
        /// <summary>
        /// The default project, used whenever a method receives a null ProjectId. It is assigned
        /// from CreateDefaultProject during workspace initialization.
        /// </summary>
        private ProjectId? projectId;
        private TargetNETFrameworkVersion targetFrameworkVersion = TargetNETFrameworkVersion.NET8_0;
        private string? customXMLDocPath;
        /// <summary>
        /// Serializes lazy workspace creation. Monitor locks are reentrant, so the nested
        /// EnsureWorkspaceCreated calls made while InitDefaultProject runs do not deadlock.
        /// </summary>
        private object workspaceLock = new object();
        /// <summary>
        /// Per-project preprocessor symbols recorded by SetProjectConditionals. GetConditionals
        /// falls back to the global Conditionals array when a project has no entry, and
        /// RemoveProject drops the entry.
        /// </summary>
        private IDictionary<ProjectId, string[]> projectConditionals =
            new Dictionary<ProjectId, string[]>();
        private SourceCodeKind sourceKind;
        /// <summary>
        /// Only set for script solutions. When present, WithDefaultAssemblies adds a reference to
        /// the assembly that declares this type.
        /// </summary>
        private Type? scriptGlobalsType;

        /// <summary>
        /// Created on first use and shared by every method that is not handed an explicit provider
        /// or target framework.
        /// </summary>
        private Lazy<IDefaultAssembliesProvider> defaultAssembliesProvider
            = new Lazy<IDefaultAssembliesProvider>(
                DefaultAssembliesProviderFactory.CreateDefaultAssembliesProvider);

        /// <summary>
        /// Subscribers are added through AddNotifier. Notify raises the event, and Update only
        /// calls Notify when no update batch is open.
        /// </summary>
        private event EventHandler? NotifyHandler;

        /// <summary>
        /// Initializes a new instance of the <see cref="RoslynSolution"/> class.
        /// </summary>
        /// <param name="sourceKind">Defines the kind of source code.</param>
        /// <param name="scriptGlobalsType">
        /// The type of the globals object for Rosslyn script.</param>
        public RoslynSolution(
            SourceCodeKind sourceKind = SourceCodeKind.Regular,
            Type? scriptGlobalsType = null)
        {
            // A globals type passed for a regular (non-script) source kind is ignored, so
            // ScriptGlobalsType stays null in that case.
            this.sourceKind = sourceKind;
            if (sourceKind == SourceCodeKind.Script)
                this.scriptGlobalsType = scriptGlobalsType;
        }

        /// <summary>
        /// Gets or sets target .NET framework version.
        /// </summary>
        public TargetNETFrameworkVersion TargetFrameworkVersion
        {
            get
            {
                return targetFrameworkVersion;
            }

            set
            {
                targetFrameworkVersion = value;
            }
        }

        /// <summary>
        /// Gets a value that defines kind of source code (e.g. script/regular).
        /// </summary>
        public SourceCodeKind SourceKind
        {
            get => sourceKind;
        }

        /// <summary>
        /// Gets or sets frame work path.
        /// </summary>
        public string FrameworkPath
        {
            get
            {
                // With no explicit path, the reference-assembly folder is recomputed from
                // TargetFrameworkVersion on every read. Changing the version later therefore
                // changes the path unless one was set.
                if (frameworkPath != null)
                    return frameworkPath;
                return AssemblyReferenceResolver
                    .GetPathToDotNetFrameworkReferenceAssemblies(targetFrameworkVersion);
            }

            set
            {
                // The search paths are rebuilt only when the value actually changes, so assigning
                // the same path again keeps any custom AssemblySearchPaths.
                if (frameworkPath != value)
                {
                    frameworkPath = value;
                    // Reads back through the getter, so assigning null rebuilds the paths from the
                    // version-based default folder instead of from null.
                    assemblySearchPaths = new[]
                    {
                        FrameworkPath,
                        Path.Combine(FrameworkPath, "WPF")
                    };
                }
            }
        }

        /// <summary>
        /// Gets <see cref="Workspace"/> for current solution.
        /// </summary>
        public Workspace? Workspace
        {
            get
            {
                // Reading this property is enough to trigger workspace and default-project
                // creation.
                EnsureWorkspaceCreated();
                return workspace;
            }
        }

        /// <summary>
        /// Gets project id.
        /// </summary>
        public ProjectId? ProjectId
        {
            get
            {
                EnsureWorkspaceCreated();
                return projectId;
            }
        }

        /// <summary>
        /// Gets current solution for the workspace.
        /// </summary>
        public Solution? Solution
        {
            get
            {
                EnsureWorkspaceCreated();
                // Returns a snapshot. Later edits produce a new Solution object, so callers should
                // re-read this property rather than keep the old one.
                return workspace?.CurrentSolution;
            }
        }

        /// <summary>
        /// Gets or sets default assemblies search paths for <see cref="Project"/>.
        /// </summary>
        public virtual string[] AssemblySearchPaths
        {
            get
            {
                return assemblySearchPaths;
            }

            set
            {
                assemblySearchPaths = value;
                // Script compilation options are rebuilt only for script solutions that already
                // have a default project. Reading ProjectId here may itself create the workspace.
                if (SourceKind == SourceCodeKind.Script && ProjectId != null)
                {
                    ApplySolutionChanges(s
                        => s.WithProjectCompilationOptions(ProjectId, GetCompilationOptions()));
                }
            }
        }

        /// <summary>
        /// Gets or sets script reference resolver search paths(e.g f.sx . f.dll in the same folder as f.fsx).
        /// </summary>
        public virtual string[] ScriptSearchPaths
        {
            get
            {
                return scriptSearchPaths;
            }

            set
            {
                scriptSearchPaths = value;
                // Same refresh as the assembly search paths setter, because script compilation
                // options are built from both path arrays.
                if (SourceKind == SourceCodeKind.Script && ProjectId != null)
                {
                    ApplySolutionChanges(s
                        => s.WithProjectCompilationOptions(ProjectId, GetCompilationOptions()));
                }
            }
        }

        /// <summary>
        /// Defines language conditional defines (parse options).
        /// </summary>
        public virtual string[] Conditionals
        {
            get
            {
                return conditionals;
            }

            set
            {
                conditionals = value;
                // Also pushes the symbols into the default project's parse options. That call
                // creates the workspace if needed, and records nothing when there is no default
                // project.
                SetProjectConditionals(value, ProjectId);
            }
        }

        /// <summary>
        /// Gets or sets base directory for the solution.
        /// </summary>
        public string BaseDirectory
        {
            get
            {
                return baseDirectory;
            }

            set
            {
                // A value set before the workspace exists is overwritten by InitWorkspace.
                baseDirectory = value;
            }
        }

        /// <summary>
        /// Gets how many BeginUpdate was called.
        /// </summary>
        public int UpdateCount
        {
            get
            {
                return updateCount;
            }
        }

        /// <summary>
        /// File path on which global XML doc should be loaded from
        /// when assembly has no XML doc assigned.
        /// </summary>
        public string? CustomXMLDocPath
        {
            get
            {
                return customXMLDocPath;
            }
            set
            {
                customXMLDocPath = value;
            }
        }

        /// <summary>
        /// Gets current project (current solution and <see cref="ProjectId" />).
        /// </summary>
        protected Project? Project
        {
            get
            {
                // Resolves the default project against the latest Solution on each read, so it
                // never returns a project from an old snapshot.
                Solution? solution = Solution;
                if (solution == null)
                    return null;
                ProjectId? id = ProjectId;
                if (id == null)
                    return null;
                return solution.GetProject(id);
            }
        }

        /// <summary>
        /// Gets the type of the globals object for a script(<see cref="SourceKind"/>).
        /// </summary>
        protected Type? ScriptGlobalsType
        {
            get
            {
                return scriptGlobalsType;
            }
        }

        private static string? RemoveExtension(string? fileName)
        {
            // Strips only the extension and keeps the directory, so "scripts/a.csx" becomes
            // "scripts/a" joined with the platform separator. Null or empty input is returned
            // unchanged.
            if (string.IsNullOrEmpty(fileName))
                return fileName;
            return Path.Combine(
                Path.GetDirectoryName(fileName)!,
                Path.GetFileNameWithoutExtension(fileName));
        }

        /// <summary>
        /// Finds the document in the <paramref name="solution"/> with the specified
        /// <paramref name="fileName"/> and <paramref name="projectId"/>.
        /// </summary>
        /// <param name="solution">The solution.</param>
        /// <param name="projectId">The project id.</param>
        /// <param name="fileName">The name of the file to search.</param>
        /// <returns>
        /// Document from
        /// the <paramref name="solution" />.
        /// </returns>
        public static Document? FindDocument(
            Solution? solution,
            ProjectId? projectId,
            string? fileName)
        {
            if (solution == null)
                return null;
            Document? document = null;
            // The first lookup matches the full file path in any project. Only when no document
            // has that path does the search fall back to matching names.
            ImmutableArray<DocumentId> docIds = solution!.GetDocumentIdsWithFilePath(fileName);
            if (docIds.Any())
            {
                // When several documents share the path, the first id returned by Roslyn is used.
                DocumentId docId = docIds.First();
                Project? docProject = solution.GetProject(docId.ProjectId);
                document = docProject?.GetDocument(docId);
            }
            else
            {
                // The name fallback runs only when projectId resolves to an existing project. A
                // null or unknown id returns null even if a matching name exists elsewhere.
                Project? project = projectId == null ? null : solution.GetProject(projectId);
                if (project != null)
                {
                    // OrderBy on a bool puts false before true, so every other project is searched
                    // first and the given project is searched last.
                    foreach (var proj in solution.Projects.OrderBy(p => p == project))
                    {
                        // Names are compared case-insensitively. SingleOrDefault throws
                        // InvalidOperationException if one project holds two documents whose names
                        // differ only by case.
                        document = proj.Documents.SingleOrDefault(x
                            => string.Compare(x.Name, fileName, true) == 0);
                        if (document != null)
                            break;
                    }
                }
            }

            return document;
        }

        /// <summary>
        /// Finds the document in the solution with the specified <paramref name="fileName"/>.
        /// </summary>
        /// <param name="fileName">The name of the file to search.</param>
        /// <param name="projectId">The optional project id.</param>
        /// <returns>
        /// Document from
        /// the solution.
        /// </returns>
        public Document? FindDocument(string? fileName, ProjectId? projectId = null)
        {
            // An explicit project id limits the search to that project and matches only the
            // document name, not the full path.
            if (projectId != null)
            {
                var pr = GetProject(projectId);
                return pr?.Documents.SingleOrDefault(x
                    => string.Compare(x.Name, fileName, true) == 0);
            }

            // Here projectId is always null, so the default project id is what reaches the
            // path-then-name search.
            return FindDocument(Solution, projectId != null ? projectId : this.projectId, fileName);
        }

        /// <inheritdoc/>
        public virtual Project? GetProject(ProjectId? projectId)
        {
            // A null id returns null instead of falling back to the default project.
            // GetProjectOrDefault is the method that applies that fallback.
            if (projectId == null)
                return null;
            Solution? solution = Solution;
            return solution?.GetProject(projectId);
        }

        /// <inheritdoc/>
        public virtual Project? GetProject(string? projectName)
        {
            if (string.IsNullOrEmpty(projectName))
                return null;
            Solution? solution = Solution;
            // Exact, case-sensitive name match. The first project with that name wins.
            return solution?.Projects.FirstOrDefault(x => x.Name == projectName);
        }

        /// <inheritdoc/>
        public virtual ProjectId? AddProject(string? projectName, string? projectPath)
        {
            // No project is created in this class, so callers get null unless an override supplies
            // one.
            return null;
        }

        /// <inheritdoc/>
        public virtual bool RemoveProject(ProjectId? projectId)
        {
            var solution = Solution;
            if (solution == null)
                return false;
            Project? project = GetProject(projectId);
            if (project == null)
                return false;
            // Open documents are closed first, so the workspace does not keep editor state for
            // documents that the removed project no longer contains.
            foreach (DocumentId id in project.DocumentIds)
            {
                if (workspace!.IsDocumentOpen(id))
                    workspace!.CloseDocument(id);
            }

            ApplySolutionChanges(s => s.RemoveProject(projectId));
            // Clears the stored conditionals so a stale entry cannot be returned by
            // GetConditionals for this id.
            projectConditionals.Remove(projectId!);
            Update();
            return true;
        }

        /// <inheritdoc/>
        public virtual ProjectId? CreateDefaultProject()
        {
            return null;
        }

        /// <inheritdoc/>
        public virtual ProjectInfo? CreateProjectInfo(string? projectName, string? projectPath)
        {
            return null;
        }

        /// <inheritdoc/>
        public virtual ProjectId? AddProject(ProjectInfo? projectInfo)
        {
            // The id is read before the change is applied. A null projectInfo therefore throws
            // NullReferenceException before the workspace is touched.
            var result = projectInfo!.Id;
            ApplySolutionChanges(s => s.AddProject(projectInfo));
            return result;
        }

        /// <inheritdoc/>
        public virtual string? ResolveAssemblyName(string? name, IDefaultAssembliesProvider? defaultAssembliesProvider = null)
        {
            EnsureWorkspaceCreated();
            // A new resolver is built on every call, so changes to the search paths or base
            // directory take effect immediately.
            AssemblyReferenceResolver helper = new AssemblyReferenceResolver(assemblySearchPaths, null, baseDirectory);
            string? path = helper.ResolveAssemblyName(name, defaultAssembliesProvider ?? this.defaultAssembliesProvider.Value, false);
            return path;
        }

        /// <inheritdoc/>
        public virtual ProjectId? ResolveProjectId(string? reference)
        {
            EnsureWorkspaceCreated();
            Solution? solution = Solution;
            if (solution == null)
                return null;
            // Matches the project name exactly and returns the first match. Project references
            // given as names are resolved through this method.
            var p = solution.Projects.FirstOrDefault(x => x.Name == reference);
            if (p == null)
                return null;
            return p.Id;
        }

        /// <inheritdoc/>
        public virtual bool RegisterNamespaces(string[]? nameSpaces, ProjectId? projectId = null, string? rootNamespace = null)
        {
            EnsureWorkspaceCreated();
            // In this class the call only ensures the workspace exists and reports that nothing
            // was registered.
            return false;
        }

        /// <inheritdoc/>
        public virtual bool RegisterAssembly(string? name, ProjectId? projectId = null)
        {
            // Resolution failure returns false. An assembly that is already referenced, compared
            // by path ignoring case, returns true without adding a duplicate.
            var path = ResolveAssemblyName(name);
            if (string.IsNullOrEmpty(path))
                return false;
            Project? project = GetProjectOrDefault(projectId);
            var exist = FindReference(project, path);
            if (exist != null)
                return true;
            var r = CreateMetadataReference(path!, name!);
            // AddReference repeats the duplicate check against the latest solution and raises
            // Update when it adds the reference.
            AddReference(r, projectId);
            return true;
        }

        /// <summary>
        /// Unregisters the assembly with the specified <paramref name="name"/>
        /// from the <paramref name="projectId"/>.
        /// </summary>
        /// <param name="name">The name of assembly to unregister.</param>
        /// <param name="projectId">Optional project identifier.</param>
        /// <returns>True if assembly was unregistered and false otherwise.</returns>
        public bool UnregisterAssembly(string name, ProjectId? projectId = null)
        {
            var path = ResolveAssemblyName(name);
            if (string.IsNullOrEmpty(path))
                return false;
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            // The reference is matched by its Display string against the resolved path, ignoring
            // case, so unregistering works only for references created from that same file path.
            MetadataReference? reference = project.MetadataReferences
                .FirstOrDefault(meta => meta.Display.ToLower() == path.ToLower());
            if (reference == null)
                return false;
            ApplySolutionChanges(s => s.RemoveMetadataReference(project.Id, reference));
            Update();
            return true;
        }

        /// <inheritdoc/>
        public virtual void AddReference(MetadataReference? reference, ProjectId? projectId = null)
        {
            EnsureWorkspaceCreated();

            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return;
            // A null reference throws NullReferenceException here. A reference whose Display is
            // already present is skipped silently, and in that case no Update is raised.
            if (FindReference(project, reference!.Display) == null)
            {
                ApplySolutionChanges(s => s.AddMetadataReference(project.Id, reference));
                Update();
            }
        }

        /// <inheritdoc/>
        public virtual bool RegisterAssemblies(string[]? references, ProjectId? projectId = null, TargetFramework? targetFramework = null)
        {
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            BeginUpdate();
            try
            {
                var newReferences = new List<MetadataReference>();
                // A supplied target framework gets its own new provider on every call. Otherwise
                // the shared lazy provider is used.
                var provider = targetFramework == null ? defaultAssembliesProvider.Value
                    : DefaultAssembliesProviderFactory.CreateDefaultAssembliesProvider(targetFramework);
                // A null array throws NullReferenceException inside the try, so EndUpdate still
                // runs. Names that cannot be resolved are skipped, and the method still returns
                // true.
                foreach (string item in references!)
                {
                    var path = ResolveAssemblyName(item, provider);
                    if (!string.IsNullOrEmpty(path))
                    {
                        var exist = FindReference(project, path);
                        if (exist == null)
                        {
                            var r = CreateMetadataReference(path!, item);
                            newReferences.Add(r);
                        }
                    }
                }

                // All new references go in one solution change, which produces a single workspace
                // edit instead of one per assembly.
                if (newReferences.Count > 0)
                {
                    ApplySolutionChanges(s
                        => s.AddMetadataReferences(project.Id, newReferences));
                }
            }
            finally
            {
                EndUpdate();
            }

            return true;
        }

        /// <summary>
        /// Unregisters the assemblies with the specified names
        /// from the <paramref name="projectId"/>.
        /// </summary>
        /// <param name="references">The array of assemblies.</param>
        /// <param name="projectId">Optional project identifier.</param>
        /// <returns>True if assembly was unregistered and false otherwise.</returns>
        public bool UnregisterAssemblies(string[] references, ProjectId? projectId = null)
        {
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            BeginUpdate();
            try
            {
                var referencesToRemove = new List<MetadataReference>();
                foreach (string item in references)
                {
                    var path = ResolveAssemblyName(item);
                    if (!string.IsNullOrEmpty(path))
                    {
                        var reference = FindReference(project, path);
                        if (reference != null)
                            referencesToRemove.Add(reference);
                    }
                }

                if (referencesToRemove.Count > 0)
                {
                    // Each removal is applied separately. The surrounding BeginUpdate keeps this
                    // to one notification, raised by EndUpdate.
                    foreach (MetadataReference reference in referencesToRemove)
                    {
                        ApplySolutionChanges(s
                            => s.RemoveMetadataReference(project.Id, reference));
                    }
                }
            }
            finally
            {
                EndUpdate();
            }

            return true;
        }

        /// <inheritdoc/>
        public virtual bool RegisterProjectReferences(string[]? projectReferences, ProjectId? projectId = null)
        {
            EnsureWorkspaceCreated();
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            BeginUpdate();
            try
            {
                var newReferences = new List<ProjectReference>();
                foreach (string item in projectReferences!)
                {
                    // Names are resolved to ids by exact project name. Unknown names and projects
                    // that are already referenced are skipped.
                    var id = ResolveProjectId(item);
                    if (id != null && FindProjectReference(project, id) == null)
                    {
                        var r = CreateProjectReference(id);
                        newReferences.Add(r);
                    }
                }

                if (newReferences.Count > 0)
                {
                    ApplySolutionChanges(s
                        => s.AddProjectReferences(project.Id, newReferences));
                }
            }
            finally
            {
                EndUpdate();
            }

            return true;
        }

        /// <inheritdoc/>
        public virtual bool RegisterProjectReferences(ProjectId[]? projectReferences, ProjectId? projectId = null)
        {
            EnsureWorkspaceCreated();
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            BeginUpdate();
            try
            {
                var newReferences = new List<ProjectReference>();
                foreach (ProjectId item in projectReferences!)
                {
                    // Ids are used as given. They are not checked against the solution before the
                    // reference is added.
                    if (FindProjectReference(project, item) == null)
                        newReferences.Add(CreateProjectReference(item));
                }

                if (newReferences.Count > 0)
                {
                    ApplySolutionChanges(s
                        => s.AddProjectReferences(project.Id, newReferences));
                }
            }
            finally
            {
                EndUpdate();
            }

            return true;
        }

        /// <inheritdoc/>
        public virtual bool UnregisterProjectReferences(string[]? projectReferences, ProjectId? projectId = null)
        {
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            BeginUpdate();
            try
            {
                var referencesToRemove = new List<ProjectReference>();
                // Replacing the reference list with the still-empty list removes every project
                // reference of the project in one change.
                if (projectReferences == null)
                {
                    // unregister all.

                    ApplySolutionChanges(s
                        => s.WithProjectReferences(project.Id, referencesToRemove));

                    // Returning from inside try still runs the finally block, so EndUpdate
                    // balances the earlier BeginUpdate.
                    return true;
                }
                else
                {
                    // unregister only what is proposes.

                    foreach (string item in projectReferences)
                    {
                        var id = ResolveProjectId(item);
                        if (id != null)
                        {
                            var reference =
                                FindProjectReference(project, id);
                            if (reference != null)
                                referencesToRemove.Add(reference);
                        }
                    }
                }

                if (referencesToRemove.Count > 0)
                {
                    foreach (ProjectReference reference in referencesToRemove)
                    {
                        ApplySolutionChanges(s
                            => s.RemoveProjectReference(project.Id, reference));
                    }
                }
            }
            finally
            {
                EndUpdate();
            }

            return true;
        }

        /// <inheritdoc/>
        public void RegisterCodeFiles(
            string[] files,
            ProjectId? projectId = null)
        {
            EnsureWorkspaceCreated();
            BeginUpdate();
            try
            {
                foreach (var file in files)
                {
                    // Paths that do not exist on disk are skipped without error.
                    if (File.Exists(file))
                    {
                        // A file that is already registered has its text replaced, keeping the
                        // same DocumentId. A new file is added but not opened.
                        Document? current = FindDocument(file, projectId);
                        if (current != null)
                            ReplaceDocument(current.Id, File.ReadAllText(file));
                        else
                            AddDocument(file, File.ReadAllText(file), projectId, false);
                    }
                }
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <inheritdoc/>
        public bool RegisterCode(string? fileName, string? text, ProjectId? projectId = null)
        {
            // Supplied text takes precedence over the file on disk. The file is read only when
            // text is null, and false is returned only when both are missing.
            if (text == null && !File.Exists(fileName!))
                return false;
            EnsureWorkspaceCreated();
            BeginUpdate();
            try
            {
                Document? current = FindDocument(fileName, projectId);
                if (current != null)
                    ReplaceDocument(current.Id, text != null ? text : File.ReadAllText(fileName!));
                else
                    AddDocument(fileName!, text != null ? text : File.ReadAllText(fileName!), projectId, false);
            }
            finally
            {
                EndUpdate();
            }

            return true;
        }

        /// <inheritdoc/>
        public void RegisterCodeText(
            string? fileName,
            string? text,
            ProjectId? projectId = null)
        {
            // Unlike RegisterCode, there is no fallback to reading the file, so null text throws
            // ArgumentNullException.
            if (text == null)
                throw new ArgumentNullException(nameof(text));
            EnsureWorkspaceCreated();
            BeginUpdate();
            try
            {
                Document? current = FindDocument(fileName, projectId);
                if (current != null)
                    ReplaceDocument(current.Id, text!);
                else
                    AddDocument(fileName!, text!, projectId, false);
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <inheritdoc/>
        public void UnregisterCode(
            string? fileName,
            ProjectId? projectId = null)
        {
            BeginUpdate();
            try
            {
                RemoveDocument(fileName, projectId);
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <inheritdoc/>
        public void ReplaceCodeFile(string? file, string text, ProjectId projectId)
        {
            // Same text-or-file rule as RegisterCode, but a missing source returns silently.
            if (text == null && !File.Exists(file))
                return;
            EnsureWorkspaceCreated();
            BeginUpdate();
            try
            {
                Document? current = FindDocument(file, projectId);
                if (current != null)
                    ReplaceDocument(current.Id, text != null ? text : File.ReadAllText(file!));
                else
                    AddDocument(file!, text != null ? text : File.ReadAllText(file!), projectId, false);
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <inheritdoc/>
        public void UnregisterCodeFiles(string[]? files, ProjectId? projectId = null)
        {
            BeginUpdate();
            try
            {
                // A null array throws NullReferenceException, and EndUpdate still runs. Names that
                // are not found are ignored because RemoveDocument returns false for them.
                foreach (var file in files!)
                    RemoveDocument(file, projectId);
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <inheritdoc/>
        public virtual IRoslynSolution? WithDefaultAssemblies(
            TechnologyEnvironment technology = TechnologyEnvironment.CSharpOnly,
            bool keepExisting = false,
            ProjectId? projectId = null,
            TargetFramework? targetFramework = null,
            bool minimal = false)
        {
            EnsureWorkspaceCreated();
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return null;
            BeginUpdate();
            try
            {
                // Chooses the provider the same way as RegisterAssemblies: a new provider per call
                // when a target framework is given, otherwise the shared one.
                var provider = targetFramework == null ? defaultAssembliesProvider.Value
                    : DefaultAssembliesProviderFactory.CreateDefaultAssembliesProvider(targetFramework);
                var references = new List<MetadataReference>();
                IEnumerable<MetadataReference>? defReferences = null;

                // The minimal path filters the full default list through the dependency service
                // and resolves the result directly, bypassing the shared reference cache.
                if (minimal)
                {
                    var defaultAssemblies = GetDefaultAssemblies(technology, targetFramework, provider);
                    var minimalAssemblies = MinimalDotNetCoreDependenciesService.GetReferences(
                        defaultAssemblies,
                        technology,
                        true,
                        false).ToArray();
                    defReferences = GetDefaultReferences(minimalAssemblies, provider);
                }

                // The non-minimal path goes through the static cache, so repeated calls with the
                // same technology, framework version and language reuse the same reference
                // objects.
                defReferences ??= GetDefaultReferences(technology, targetFramework, provider);

                foreach (MetadataReference item in defReferences)
                {
                    // With keepExisting, defaults whose file path is already referenced are
                    // skipped. Those existing references are appended unchanged further down.
                    if (keepExisting)
                    {
                        var path = (item as PortableExecutableReference)?.FilePath;
                        if (FindReference(project, path) != null)
                            continue;
                    }

                    references.Add(item);
                }

                // The globals assembly is resolved through the same provider and added under its
                // simple assembly name.
                if (scriptGlobalsType != null)
                {
                    Assembly assembly = scriptGlobalsType.Assembly;

                    // A dynamic assembly cannot be referenced.
                    if (!assembly.IsDynamic)
                    {
                        string? path = ResolveAssemblyName(assembly.Location, provider);
                        if (!string.IsNullOrEmpty(path))
                        {
                            if (!keepExisting || (FindReference(project, path) == null))
                                references.Add(CreateMetadataReference(path!, assembly.GetName().Name!));
                        }
                    }
                }

                // WithProjectMetadataReferences replaces the whole list. Without keepExisting,
                // every earlier reference, including ones added by RegisterAssembly, is dropped.
                if (keepExisting && project != null)
                {
                    foreach (MetadataReference item in project.MetadataReferences)
                        references.Add(item);
                }

                ApplySolutionChanges(s
                    => s.WithProjectMetadataReferences(project.Id, references));
            }
            finally
            {
                EndUpdate();
            }

            // Returns this instance so further calls can be chained, and null only when there is
            // no target project.
            return this;
        }

        /// <inheritdoc/>
        public virtual bool RemoveDocument(DocumentId? documentId)
        {
            Solution? solution = Solution;
            if (solution == null)
                return false;
            var removed = false;

            // Runs inside ApplySolutionChanges, possibly more than once on retries. The captured
            // removed flag reflects the last attempt, which is the one the workspace accepted.
            Solution ModifiedSolution(Solution s)
            {
                if (!(removed = s.ContainsDocument(documentId)))
                    return s;
                return s.RemoveDocument(documentId!);
            }

            // For scripts, documents that embed this one are refreshed while it still exists in
            // the solution, since the refresh needs to read its file path.
            if (sourceKind == SourceCodeKind.Script)
                ResolveEmbeddedDocuments(documentId);
            // The document is closed before removal so the workspace is not left tracking an open
            // document that is no longer in the solution.
            CloseDocument(documentId);
            ApplySolutionChanges(ModifiedSolution);
            // Update is raised only when a document was actually removed. An unknown id returns
            // false without any notification.
            if (removed == true)
                Update();
            return removed;
        }

        /// <inheritdoc/>
        public virtual void OpenDocument(DocumentId? documentId)
        {
            // Opening an already open document is a no-op, so calling this again does not reset
            // editor state.
            if (workspace!.IsDocumentOpen(documentId))
                return;
            workspace!.OpenDocument(documentId!, activate: true);
        }

        /// <inheritdoc/>
        public bool IsDocumentOpen(DocumentId? documentId)
        {
            return workspace!.IsDocumentOpen(documentId);
        }

        /// <inheritdoc/>
        public virtual bool CloseDocument(DocumentId? documentId)
        {
            // The return value says whether the document was open, not whether it exists.
            if (workspace!.IsDocumentOpen(documentId))
            {
                workspace!.CloseDocument(documentId!);
                return true;
            }

            return false;
        }

        /// <inheritdoc/>
        public virtual bool RemoveDocument(string? fileName, ProjectId? projectId = null)
        {
            Document? document = FindDocument(fileName, projectId);
            if (document == null)
                return false;
            return RemoveDocument(document.Id);
        }

        /// <inheritdoc/>
        public virtual DocumentId? AddDocument(
            string? fileName,
            SourceText? text,
            ProjectId? projectId = null,
            bool open = true)
        {
            Solution? solution = Solution;
            if (solution == null)
                return null;
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return null;
            if (text == null)
                return null;
            // The file name serves as the debug name of the new id and as both the document name
            // and file path, which lets FindDocument locate it by either.
            DocumentId documentId = DocumentId.CreateNewId(project.Id, fileName);

            ApplySolutionChanges(s
              => s.AddDocument(documentId, fileName!, text!, filePath: fileName));

            // Embedded-script refresh happens after the document is added, so scripts that
            // reference the new file are re-annotated.
            if (sourceKind == SourceCodeKind.Script)
                ResolveEmbeddedDocuments(documentId);

            // Documents are opened by default. Bulk registration methods pass false to avoid
            // opening each file.
            if (open)
                workspace!.OpenDocument(documentId, activate: true);
            // Inside a batch this is suppressed, and EndUpdate raises one notification instead.
            Update();

            return documentId;
        }

        /// <inheritdoc/>
        public virtual DocumentId? AddDocument(
            string? fileName,
            string? text,
            ProjectId? projectId = null,
            bool open = true)
        {
            return AddDocument(
              fileName,
              SourceText.From(text!),
              projectId,
              open);
        }

        /// <inheritdoc/>
        public virtual bool ReplaceDocument(DocumentId? documentId, string text)
        {
            return ReplaceDocument(documentId, SourceText.From(text!));
        }

        /// <inheritdoc/>
        public virtual bool ReplaceDocument(DocumentId? documentId, SourceText? text)
        {
            Solution? solution = Solution;
            if (solution == null)
                return false;

            try
            {
                // PreserveIdentity keeps the document's identity while its text is swapped, so the
                // same DocumentId remains valid after the replacement.
                ApplySolutionChanges(s => s.WithDocumentText(documentId, text!, PreservationMode.PreserveIdentity));
            }
            catch (System.Exception )
            {
            }

            return true;
        }

        /// <inheritdoc/>
        public bool DocumentBelongsToDefaultProject(DocumentId? documentId)
        {
            Document? document1 = Solution.GetDocument(documentId);
            // Checks against the default project id only, not against any project passed to other
            // methods.
            return document1 != null && document1.Project.Id == projectId;
        }

        /// <inheritdoc/>
        public virtual bool SetProjectConditionals(string[]? conditionals, ProjectId? projectId = null)
        {
            EnsureWorkspaceCreated();
            Project? project = GetProjectOrDefault(projectId);
            if (project == null)
                return false;
            // The conditionals are stored before the parse options are applied, so GetConditionals
            // returns them even if an override builds options from this map.
            projectConditionals[project.Id] = conditionals!;
            ApplySolutionChanges(s
                => s.WithProjectParseOptions(project.Id, GetParserOptions(conditionals)));
            return true;
        }

        /// <inheritdoc/>
        public virtual void Notify(EventArgs e)
        {
            NotifyHandler?.Invoke(this, e);
        }

        /// <inheritdoc/>
        public virtual void AddNotifier(INotifier sender)
        {
            // The same notifier added twice is subscribed twice and receives each notification
            // twice, until it is removed twice.
            NotifyHandler += sender.Notification;
        }

        /// <inheritdoc/>
        public virtual void RemoveNotifier(INotifier sender)
        {
            NotifyHandler -= sender.Notification;
        }

        /// <inheritdoc/>
        public virtual int BeginUpdate()
        {
            // Each call must be paired with EndUpdate. Otherwise updateCount stays above zero and
            // Update never notifies.
            updateCount++;
            return updateCount;
        }

        /// <inheritdoc/>
        public virtual int EndUpdate()
        {
            updateCount--;
            // Only the outermost EndUpdate notifies. For example, two BeginUpdate calls give 2,
            // the first EndUpdate gives 1 with no event, and the second gives 0 and raises it.
            if (updateCount == 0)
                Update();
            return updateCount;
        }

        /// <inheritdoc/>
        public int DisableUpdate()
        {
            // Shares the counter with BeginUpdate, but its partner EnableUpdate does not notify
            // when the count reaches zero.
            updateCount++;
            return updateCount;
        }

        /// <inheritdoc/>
        public int EnableUpdate()
        {
            // Decrements without calling Update, so changes made while updates were disabled
            // produce no notification until a later Update.
            updateCount--;
            return updateCount;
        }

        /// <inheritdoc/>
        public void Update()
        {
            // All change methods call this. Any open BeginUpdate or DisableUpdate makes it a
            // no-op.
            if (updateCount == 0)
                Notify(EventArgs.Empty);
        }

        /// <inheritdoc/>
        public void Dispose()
        {
            // Managed teardown runs in Dispose(bool), and finalization is suppressed.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Gets default assemblies (in asembly file or project names).
        /// </summary>
        protected virtual string[] GetDefaultAssemblies(
            TechnologyEnvironment technology,
            TargetFramework? targetFramework,
            IDefaultAssembliesProvider? defaultAssembliesProvider = null)
        {
            // Falls back to the shared lazy provider when none is given.
            var provider = defaultAssembliesProvider ?? this.defaultAssembliesProvider.Value;
            var items = provider.GetDefaultAssemblies(technology, targetFramework, false);
            return items;
        }

        /// <summary>
        /// Gets the language for metadata references cache.
        /// </summary>
        /// <returns>The language.</returns>
        protected virtual string GetLanguage()
        {
            // Part of the cache key in GetDefaultReferences, so overrides that return a distinct
            // language keep their cached references apart.
            return string.Empty;
        }

        /// <summary>
        /// Gets the default references.
        /// </summary>
        /// <param name="assemblies">The assemblies.</param>
        /// <param name="provider">The default assemblies provider.</param>
        /// <returns>
        /// Default references.
        /// </returns>
        protected virtual IEnumerable<MetadataReference> GetDefaultReferences(
            string[]? assemblies,
            IDefaultAssembliesProvider? provider)
        {
            // Names that do not resolve are dropped. The result can therefore hold fewer
            // references than there are input names, and it is empty for null input.
            IList<MetadataReference> references = new List<MetadataReference>();
            if (assemblies != null)
            {
                foreach (var assembly in assemblies)
                {
                    var resolvedAssembly = ResolveAssemblyName(assembly, provider);
                    if (!string.IsNullOrEmpty(resolvedAssembly))
                        references.Add(CreateMetadataReference(resolvedAssembly!, assembly));
                }
            }

            return references;
        }

        /// <summary>
        /// Gets the default references.
        /// </summary>
        /// <param name="technology">The framework technology.</param>
        /// <param name="targetFramework">The target framework.</param>
        /// <param name="provider">The default assemblies provider.</param>
        /// <returns>Default references.</returns>
        protected virtual IEnumerable<MetadataReference> GetDefaultReferences(
            TechnologyEnvironment technology,
            TargetFramework? targetFramework,
            IDefaultAssembliesProvider? provider)
        {
            IEnumerable<MetadataReference>? result = null;
            // The cache is static and shared by every instance, so the lock guards it across
            // instances.
            lock (metaDataRefernces)
            {
                // The key holds only the technology, framework version and language. The provider
                // is not part of it, so the first provider used for a key determines the cached
                // references.
                var key = $"{technology}-{targetFramework?.Version}-{GetLanguage()}";
                if (!metaDataRefernces.TryGetValue(key, out result))
                {
                    var assemblies = GetDefaultAssemblies(technology, targetFramework, provider);
                    result = GetDefaultReferences(assemblies, provider);
                    metaDataRefernces[key] = result;
                }
            }

            return result;
        }

        /// <summary>
        /// Gets the project or default one if <paramref name="projectId"/> is null.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        /// <returns>Project from solution.</returns>
        protected Project? GetProjectOrDefault(ProjectId? projectId)
        {
            // A null id falls back to the default project. When both are null, the result is null.
            return GetProject(projectId != null ? projectId : this.projectId);
        }

        /// <summary>
        /// Determines whether script(<see cref="SourceKind"/> is <see cref="SourceCodeKind.Script"/>)
        /// is referenced in specified syntax <paramref name="root"/>.
        /// </summary>
        /// <param name="root">The syntax root.</param>
        /// <param name="fileName">The name of the file with script.</param>
        /// <returns>True , if file is referenced and false otherwise.</returns>
        protected virtual bool IsScriptFileReferenced(SyntaxNode root, string fileName)
        {
            // With this base implementation no document counts as referencing a script, so
            // ResolveEmbeddedDocuments changes nothing unless it is overridden.
            return false;
        }

        /// <summary>
        /// Searches in project all script files (e.g.
        /// other documents from <paramref name="documentId">the documentId</paramref> belongs to)
        /// which embed script from <paramref name="documentId">document</paramref>
        /// and forces re-embedding them.
        /// </summary>
        /// <param name="documentId">The document id.</param>
        /// <remarks>
        /// This method is always called when the document is about to be changed or removed.
        /// This method is needed to support script functions preprocessor <c>#load</c>.
        /// </remarks>
        protected virtual void ResolveEmbeddedDocuments(DocumentId? documentId)
        {
            // The whole refresh is controlled by a global parser switch.
            if (!ParserConsts.ProcessEmbeddedScriptDocuments)
                return;

            Document? toBeRemoved = Solution!.GetDocument(documentId);
            if (toBeRemoved == null || string.IsNullOrEmpty(toBeRemoved.FilePath))
                return;
            Project? project = toBeRemoved.Project;
            if (project == null)
                return;
            foreach (Document document in project.Documents)
            {
                if (document == toBeRemoved)
                    continue;
                // Blocks on the asynchronous parse for each document in the project.
                SyntaxTree? tree = document.GetSyntaxTreeAsync().Result;
                if (tree == null)
                    continue;
                SyntaxNode? root = tree.GetRoot();
                string? path = toBeRemoved.FilePath;
                if (IsScriptFileReferenced(root, path!) == false)
                    continue;

                // A new annotation, named from the current time of day, gives the document a
                // changed syntax root, so Roslyn treats it as modified and re-evaluates its script
                // loads.
                var newRoot = root.WithAdditionalAnnotations(
                    new SyntaxAnnotation(DateTime.Now.TimeOfDay.ToString()));
                ApplySolutionChanges(s
                    => s.WithDocumentSyntaxRoot(document.Id, newRoot));
            }
        }

        /// <summary>
        /// Gets the compilation options.
        /// </summary>
        /// <returns>Compilation options.</returns>
        protected virtual CompilationOptions? GetCompilationOptions()
        {
            // Null here; the path setters apply whatever an override returns to the default
            // project of script solutions.
            return null;
        }

        /// <summary>
        /// Gets the parser options.
        /// </summary>
        /// <param name="conditionals">The project conditionals defines.</param>
        /// <returns>CSharp ParseOptions.</returns>
        protected virtual ParseOptions? GetParserOptions(string?[]? conditionals)
        {
            // Null here; SetProjectConditionals passes the result straight into the project's
            // parse options.
            return null;
        }

        /// <summary>
        /// Gets the conditionals for specified project.
        /// </summary>
        /// <param name="projectId">The project identifier.</param>
        /// <returns>Conditionals.</returns>
        protected string[] GetConditionals(ProjectId? projectId = null)
        {
            // A stored entry, even an empty array, takes priority over the global Conditionals. A
            // null or unknown id returns the global array.
            if (projectId != null && projectConditionals.TryGetValue(projectId, out var result))
                return result;
            return Conditionals;
        }

        /// <summary>
        /// Finds the metadata reference with the specified
        /// path in the <paramref name="project"/> metadata references.
        /// </summary>
        /// <param name="project">The project.</param>
        /// <param name="path">The path of the reference or script.</param>
        /// <returns>Metadata reference. </returns>
        protected virtual MetadataReference? FindReference(Project? project, string? path)
        {
            if (project == null)
                return null;
            if (string.IsNullOrEmpty(path))
                return null;
            // Matches the reference Display string against the path ignoring case. This is the
            // duplicate check used by the register and unregister methods.
            return project.MetadataReferences
                .FirstOrDefault(meta => meta.Display.ToLower() == path.ToLower());
        }

        /// <summary>
        /// Finds the projectId reference with the specified
        /// path in the <paramref name="project"/> project references.
        /// </summary>
        /// <param name="project">The project.</param>
        /// <param name="projectId">The project id.</param>
        /// <returns>Project reference. </returns>
        protected virtual ProjectReference? FindProjectReference(Project? project, ProjectId? projectId)
        {
            if (project == null)
                return null;
            if (projectId == null)
                return null;
            // Compares project ids only, so at most one reference per target project is found.
            return project.ProjectReferences.FirstOrDefault(x => x.ProjectId == projectId);
        }

        /// <summary>
        /// Applies the needed changes for the solution.
        /// </summary>
        /// <param name="action">The action which returns new solution.
        /// The last is applied into the Workspace.</param>
        protected virtual void ApplySolutionChanges(Func<Solution, Solution> action)
        {
            // Reading Solution ensures the workspace exists. If it is still null, the change is
            // dropped silently.
            if (Solution == null)
                return;
            // Each attempt re-reads the current solution and re-runs the action, so a concurrent
            // change is merged by rebuilding on top of it. Actions must tolerate running more than
            // once.
            while (true)
            {
                var new1 = action(Solution);
                if (workspace!.TryApplyChanges(new1))
                    break;
            }
        }

        /// <summary>
        /// Creates the metadata reference for specified assembly path and name.
        /// </summary>
        /// <param name="path">The assembly path.</param>
        /// <param name="name">The assembly name.</param>
        /// <returns>Metadata reference.</returns>
        protected MetadataReference CreateMetadataReference(string path, string name)
        {
            // Each reference gets a documentation provider built from the framework path, assembly
            // path and name, plus the optional fallback XML file.
            var xmlDocProvider = new RoslynDocumentationProvider(FrameworkPath!, path, name, customXMLDocPath);
            // Creates a file-based assembly reference with default properties.
            return MetadataReference.CreateFromFile(path, MetadataReferenceProperties.Assembly, xmlDocProvider);
        }

        /// <summary>
        /// Creates the project reference for specified projectId.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <returns>Project reference.</returns>
        protected ProjectReference CreateProjectReference(ProjectId? projectId)
        {
            // A null id throws from the ProjectReference constructor.
            return new ProjectReference(projectId!);
        }

        /// <summary>
        /// This method is called when an exception occurs during workspace initialization.
        /// The default behavior is to ignore the exception.
        /// </summary>
        /// <param name="exception">The exception which happen.</param>
        protected virtual void HandleException(Exception exception)
        {
        }

        /// <summary>
        /// Inits <see cref="workspace"/> with current project.
        /// </summary>
        protected virtual void InitDefaultProject()
        {
            // The id from CreateDefaultProject must be set before WithDefaultAssemblies runs,
            // because that method looks up the default project. In this class the id is null, so
            // no references are added.
            projectId = CreateDefaultProject();
            WithDefaultAssemblies();
        }

        /// <summary>
        /// Inits <see cref="workspace"/>.
        /// </summary>
        protected virtual void InitWorkspace()
        {
            // Also guarded by workspaceLock through EnsureWorkspaceCreated. This check keeps
            // reentrant calls during initialization from creating a second workspace.
            if (workspace != null)
                return;
            try
            {
                MefHostServices host = GetRoslynCompositionHost()!;
                // The workspace field is assigned before InitDefaultProject runs, so the nested
                // calls find it and return early.
                workspace = new AdhocWorkspace(host, "Custom");

                // Replaces any search paths set earlier with the framework folder and its WPF
                // subfolder.
                assemblySearchPaths =
                [
                    FrameworkPath!,
                    Path.Combine(FrameworkPath!, "WPF"),
                ];

                baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
                InitDefaultProject();
            }
            catch (Exception e)
            {
                // Any failure, including a missing composition host, goes to HandleException. The
                // workspace can then remain null even though MemberNotNull is declared on
                // EnsureWorkspaceCreated.
                HandleException(e);
            }
        }

        /// <summary>
        /// Gets Roslyn Cpmposition host.
        /// In Windows-less host (e.g. Linux) must be implemented to get
        /// <see cref="MefHostServices"/>.
        /// </summary>
        /// <returns>The host or null if not found.</returns>
        protected virtual MefHostServices? GetRoslynCompositionHost()
        {
            // user must use provider.

            return null;
        }

        /// <summary>
        /// Ensures that <see cref="workspace"/> is initialized.
        /// </summary>
        [MemberNotNull(nameof(workspace))]
        protected void EnsureWorkspaceCreated()
        {
            // Every lazy creation path funnels through this lock, so concurrent first accesses
            // build only one workspace.
            lock (workspaceLock)
            {
                InitWorkspace();
            }
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing">True if call is from Dispose method
        /// and false if call is from destructor.</param>
        protected virtual void Dispose(bool disposing)
        {
            // The workspace is the only resource released. Setting the field to null lets a later
            // access recreate it through InitWorkspace.
            if (disposing)
            {
                if (workspace != null)
                {
                    workspace.Dispose();
                    workspace = null;
                }
            }
        }
    }
}
