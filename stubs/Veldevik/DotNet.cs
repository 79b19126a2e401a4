// Stand-in for the editor core's .NET helpers: target frameworks, default assemblies and assembly resolution.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Veldevik.Common.DotNet.DefaultAssemblies;
using Veldevik.Common.DotNet.Projects;

namespace Veldevik.Common
{
    public enum TargetNETFrameworkVersion
    {
        Framework48,
        NET8_0,
    }

    public enum TechnologyEnvironment
    {
        Classic,
        CSharpOnly,
        DotNet,
        WinForms,
        WPF,
        Multi,
    }

    /// <summary>Finds the file of an assembly by name: search paths, the framework folder, then the loaded runtime.</summary>
    public class AssemblyReferenceResolver
    {
        public AssemblyReferenceResolver(IList<string> searchPaths, string frameworkPath, string baseDirectory)
        {
            SearchPaths = searchPaths ?? new List<string>();
            FrameworkPath = frameworkPath;
            BaseDirectory = baseDirectory;
        }

        public IList<string> SearchPaths { get; }
        public string FrameworkPath { get; }
        public string BaseDirectory { get; }

        public static string GetPathToDotNetFrameworkReferenceAssemblies(TargetNETFrameworkVersion version)
        {
            if (version == TargetNETFrameworkVersion.Framework48)
            {
                var candidates = new[]
                {
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), @"Reference Assemblies\Microsoft\Framework\.NETFramework\v4.8"),
                    "/usr/lib/mono/4.8-api",
                    "/usr/lib/mono/4.7.2-api",
                    "/usr/lib/mono/4.5",
                };
                foreach (var c in candidates)
                    if (Directory.Exists(c)) return c;
            }
            return RuntimeEnvironment.GetRuntimeDirectory();
        }

        public string ResolveAssemblyName(string name, IDefaultAssembliesProvider provider, bool resolveFromGAC)
        {
            if (string.IsNullOrEmpty(name)) return null;
            if (Path.IsPathRooted(name)) return File.Exists(name) ? name : null;
            var fileName = name.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) || name.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)
                ? name : name + ".dll";
            var dirs = new List<string>();
            if (!string.IsNullOrEmpty(BaseDirectory)) dirs.Add(BaseDirectory);
            dirs.AddRange(SearchPaths.Where(p => !string.IsNullOrEmpty(p)));
            if (!string.IsNullOrEmpty(FrameworkPath)) dirs.Add(FrameworkPath);
            var runtimeDir = RuntimeEnvironment.GetRuntimeDirectory();
            dirs.Add(runtimeDir);
            dirs.Add(Path.Combine(runtimeDir, "Facades"));
            dirs.Add(Path.Combine(runtimeDir, "WPF"));
            foreach (var dir in dirs)
            {
                var full = Path.Combine(dir, fileName);
                if (File.Exists(full)) return full;
            }
            try
            {
                var loaded = Assembly.Load(Path.GetFileNameWithoutExtension(fileName));
                if (!string.IsNullOrEmpty(loaded.Location)) return loaded.Location;
            }
            catch (Exception ex) when (ex is FileNotFoundException || ex is FileLoadException || ex is BadImageFormatException)
            {
            }
            return null;
        }

        public string ResolveReference(string reference, string baseFilePath, bool resolveFromGAC)
        {
            if (!string.IsNullOrEmpty(baseFilePath) && !Path.IsPathRooted(reference))
            {
                var dir = Path.GetDirectoryName(baseFilePath);
                if (!string.IsNullOrEmpty(dir))
                {
                    var relative = Path.GetFullPath(Path.Combine(dir, reference));
                    if (File.Exists(relative)) return relative;
                }
            }
            return ResolveAssemblyName(reference, null, resolveFromGAC);
        }
    }
}

namespace Veldevik.Common.DotNet.Projects
{
    public class TargetFramework
    {
        public TargetFramework(Version version, bool isDotNetCore, string profile)
        {
            Version = version;
            IsDotNetCore = isDotNetCore;
            Profile = profile;
        }

        public Version Version { get; }
        public bool IsDotNetCore { get; }
        public string Profile { get; }

        public override string ToString() => (IsDotNetCore ? "net" : "net-framework") + Version;
    }

    public static class DotNetCoreReferencesDetector
    {
        /// <summary>True for a reference that lies in a .NET (Core) shared framework or reference pack folder, e.g. .../Microsoft.NETCore.App/8.0.1/...</summary>
        public static bool IsDotNetCoreReference(string reference, out Version version)
        {
            version = null;
            if (string.IsNullOrEmpty(reference)) return false;
            var parts = reference.Replace('\\', '/').Split('/');
            for (int i = 0; i + 1 < parts.Length; i++)
            {
                if (parts[i].StartsWith("Microsoft.NETCore.App", StringComparison.OrdinalIgnoreCase)
                    && Version.TryParse(parts[i + 1].Split('-')[0], out var v))
                {
                    version = new Version(v.Major, v.Minor);
                    return true;
                }
            }
            return false;
        }
    }
}

namespace Veldevik.Common.DotNet.DefaultAssemblies
{
    public interface IDefaultAssembliesProvider
    {
        string[] GetDefaultAssemblies(TechnologyEnvironment technology, TargetFramework targetFramework, bool minimal);
    }

    /// <summary>The framework assemblies a project of each technology references by default.</summary>
    public class FrameworkDefaultAssembliesProvider : IDefaultAssembliesProvider
    {
        private static readonly string[] Core = { "mscorlib", "System", "System.Core", "System.Runtime", "netstandard" };
        private static readonly string[] Common = { "System.Data", "System.Xml", "System.Xml.Linq", "System.Drawing", "System.Net.Http", "Microsoft.CSharp", "Microsoft.VisualBasic" };
        private static readonly string[] WinForms = { "System.Windows.Forms", "System.Deployment" };
        private static readonly string[] Wpf = { "WindowsBase", "PresentationCore", "PresentationFramework", "System.Xaml" };

        public string[] GetDefaultAssemblies(TechnologyEnvironment technology, TargetFramework targetFramework, bool minimal)
        {
            var list = new List<string>(Core);
            if (minimal || technology == TechnologyEnvironment.CSharpOnly) return list.ToArray();
            list.AddRange(Common);
            if (technology == TechnologyEnvironment.WinForms || technology == TechnologyEnvironment.Classic || technology == TechnologyEnvironment.Multi)
                list.AddRange(WinForms);
            if (technology == TechnologyEnvironment.WPF || technology == TechnologyEnvironment.Multi)
                list.AddRange(Wpf);
            return list.ToArray();
        }
    }

    public static class DefaultAssembliesProviderFactory
    {
        public static IDefaultAssembliesProvider CreateDefaultAssembliesProvider() => new FrameworkDefaultAssembliesProvider();

        public static IDefaultAssembliesProvider CreateDefaultAssembliesProvider(TargetFramework targetFramework) => new FrameworkDefaultAssembliesProvider();
    }

    public static class MinimalDotNetCoreDependenciesService
    {
        /// <summary>Keeps the core libraries of a default list, plus the technology's own when asked.</summary>
        public static IEnumerable<string> GetReferences(string[] assemblies, TechnologyEnvironment technology, bool includeCore, bool includeTechnology)
        {
            var core = new FrameworkDefaultAssembliesProvider().GetDefaultAssemblies(TechnologyEnvironment.CSharpOnly, null, true);
            var technologyOwn = new FrameworkDefaultAssembliesProvider().GetDefaultAssemblies(technology, null, false).Except(core);
            return (assemblies ?? new string[0]).Where(a => (includeCore && core.Contains(a)) || (includeTechnology && technologyOwn.Contains(a)));
        }
    }
}
