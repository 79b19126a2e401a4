// Stand-in for the editor core's project model: a project and a .NET project read from an MSBuild file, and a solution.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Veldevik.Common.DotNet.Projects;

namespace Veldevik.Common.Projects
{
    /// <summary>What the new-project dialog asks for.</summary>
    public struct ProjectCreationData
    {
        public ProjectCreationData(string language, string projectType, string projectName, string templatePath, string description, string projectLocation)
        {
            Language = language;
            ProjectType = projectType;
            ProjectName = projectName;
            TemplatePath = templatePath;
            Description = description;
            ProjectLocation = projectLocation;
        }

        public string Language { get; set; }
        public string ProjectType { get; set; }
        public string ProjectName { get; set; }
        public string TemplatePath { get; set; }
        public string Description { get; set; }
        public string ProjectLocation { get; set; }
    }

    public class Project
    {
        public string ProjectName { get; set; }
        public string ProjectFileName { get; set; }
        public virtual string DefaultExtension => Path.GetExtension(ProjectFileName ?? string.Empty) == ".vbproj" ? ".vb" : ".cs";
        public IList<string> Files { get; } = new List<string>();
        public bool IsFolder { get; set; }
        public bool IsModified { get; set; }

        /// <summary>Reads the project file.</summary>
        public virtual void Load(string fileName)
        {
            ProjectFileName = fileName;
            ProjectName = Path.GetFileNameWithoutExtension(fileName);
            IsModified = false;
        }
    }
}

namespace Veldevik.Common.Projects.DotNet
{
    using Veldevik.Common.Projects;

    /// <summary>A C# or VB project read from its MSBuild file: items, references, imports and settings.</summary>
    public class DotNetProject : Project
    {
        public class AssemblyReference
        {
            public string Name { get; set; }
            public string FullName { get; set; }
            public string HintPath { get; set; }
        }

        public class ProjectReference
        {
            public string ProjectName { get; set; }
            public string ProjectPath { get; set; }
        }

        public class FrameworkReference
        {
            public string Name { get; set; }
            public IList<AssemblyReference> Assemblies { get; } = new List<AssemblyReference>();
        }

        public class SolutionFolderSettings
        {
            public IList<DotNetProject> Nodes { get; } = new List<DotNetProject>();
        }

        public IList<AssemblyReference> References { get; } = new List<AssemblyReference>();
        public IList<AssemblyReference> AutoReferences { get; } = new List<AssemblyReference>();
        public IList<ProjectReference> ProjectReferences { get; } = new List<ProjectReference>();
        public IList<FrameworkReference> FrameworkReferences { get; } = new List<FrameworkReference>();
        public IList<string> Folders { get; } = new List<string>();
        public IList<string> Resources { get; } = new List<string>();
        public IList<string> ImportedNamespaces { get; } = new List<string>();
        public IList<string> SolutionItems { get; } = new List<string>();
        public SolutionFolderSettings SolutionSettings { get; } = new SolutionFolderSettings();
        public DotNetProject Parent { get; set; }
        public string MyType { get; set; }
        public string RootNamespace { get; set; }
        public TargetFramework TargetFramework { get; set; }
        public bool IsWpf { get; set; }

        public override void Load(string fileName)
        {
            base.Load(fileName);
            var doc = XDocument.Load(fileName);
            var dir = Path.GetDirectoryName(Path.GetFullPath(fileName));
            string Prop(string name) => doc.Descendants().FirstOrDefault(e => e.Name.LocalName == name)?.Value;
            IEnumerable<XElement> Items(string name) => doc.Descendants().Where(e => e.Name.LocalName == name);
            RootNamespace = Prop("RootNamespace") ?? ProjectName;
            MyType = Prop("MyType");
            IsWpf = string.Equals(Prop("UseWPF"), "true", StringComparison.OrdinalIgnoreCase);
            var tf = Prop("TargetFramework") ?? Prop("TargetFrameworkVersion");
            var m = tf == null ? null : Regex.Match(tf, @"^(net|v)(\d+)\.?(\d*)");
            if (m != null && m.Success)
            {
                bool core = m.Groups[1].Value == "net" && tf.Contains(".");
                var version = core ? new Version(int.Parse(m.Groups[2].Value), m.Groups[3].Value == "" ? 0 : int.Parse(m.Groups[3].Value))
                    : m.Groups[1].Value == "v" ? new Version(int.Parse(m.Groups[2].Value), m.Groups[3].Value == "" ? 0 : int.Parse(m.Groups[3].Value))
                    : new Version(m.Groups[2].Value[0] - '0', m.Groups[2].Value.Length > 1 ? m.Groups[2].Value[1] - '0' : 0);
                TargetFramework = new TargetFramework(version, core, null);
            }
            string Full(string include) => Path.GetFullPath(Path.Combine(dir, include.Replace('\\', Path.DirectorySeparatorChar)));
            foreach (var e in Items("Compile"))
                if (e.Attribute("Include") != null) Files.Add(Full(e.Attribute("Include").Value));
            foreach (var e in Items("Page").Concat(Items("None")).Concat(Items("Content")))
                if (e.Attribute("Include") != null) Files.Add(Full(e.Attribute("Include").Value));
            foreach (var e in Items("EmbeddedResource"))
                if (e.Attribute("Include") != null) Resources.Add(Full(e.Attribute("Include").Value));
            foreach (var e in Items("Folder"))
                if (e.Attribute("Include") != null) Folders.Add(Full(e.Attribute("Include").Value));
            foreach (var e in Items("Import"))
                if (e.Attribute("Include") != null) ImportedNamespaces.Add(e.Attribute("Include").Value);
            foreach (var e in Items("Reference"))
            {
                var include = (string)e.Attribute("Include");
                if (include == null) continue;
                var hint = e.Elements().FirstOrDefault(x => x.Name.LocalName == "HintPath")?.Value;
                References.Add(new AssemblyReference { Name = include.Split(',')[0].Trim(), FullName = hint != null ? Full(hint) : include, HintPath = hint != null ? Full(hint) : null });
            }
            foreach (var e in Items("PackageReference"))
            {
                var include = (string)e.Attribute("Include");
                if (include != null) References.Add(new AssemblyReference { Name = include, FullName = StringConsts.NugetPrefix + include });
            }
            foreach (var e in Items("ProjectReference"))
            {
                var include = (string)e.Attribute("Include");
                if (include == null) continue;
                var name = e.Elements().FirstOrDefault(x => x.Name.LocalName == "Name")?.Value;
                ProjectReferences.Add(new ProjectReference { ProjectName = name, ProjectPath = Full(include) });
            }
        }

        /// <summary>Makes reference paths absolute against the project folder; names that are no paths stay as they are.</summary>
        public IEnumerable<string> TryResolveAbsolutePaths(IEnumerable<string> paths)
        {
            var dir = Path.GetDirectoryName(Path.GetFullPath(ProjectFileName ?? "."));
            foreach (var p in paths)
            {
                if (string.IsNullOrEmpty(p)) continue;
                if (Path.IsPathRooted(p) || !(p.Contains("/") || p.Contains("\\") || p.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)))
                    yield return p;
                else
                    yield return Path.GetFullPath(Path.Combine(dir, p));
            }
        }
    }

    /// <summary>A solution read from a .sln file: its projects, in file order.</summary>
    public class DotNetSolution
    {
        public IList<DotNetProject> Projects { get; } = new List<DotNetProject>();
        public DotNetProject DefaultProject { get; set; }
        public bool HasProjects => Projects.Count > 0;
        public bool IsModified { get; set; }
        public string SolutionName { get; set; }
        public string SolutionFileName { get; set; }

        public void Load(string fileName)
        {
            SolutionFileName = fileName;
            SolutionName = Path.GetFileNameWithoutExtension(fileName);
            var dir = Path.GetDirectoryName(Path.GetFullPath(fileName));
            var regex = new Regex("^Project\\(\"\\{[^}]+\\}\"\\)\\s*=\\s*\"([^\"]+)\",\\s*\"([^\"]+)\"");
            foreach (var line in File.ReadAllLines(fileName))
            {
                var m = regex.Match(line);
                if (!m.Success) continue;
                var path = Path.Combine(dir, m.Groups[2].Value.Replace('\\', Path.DirectorySeparatorChar));
                var project = new DotNetProject { ProjectName = m.Groups[1].Value };
                if (File.Exists(path)) project.Load(path);
                else project.IsFolder = true;
                Projects.Add(project);
            }
            DefaultProject = Projects.FirstOrDefault(p => !p.IsFolder);
            IsModified = false;
        }
    }
}
