/*
 * Extends the base project explorer tree with .NET content: after the base tree is built,
 * BuildSyntaxTree adds a Dependencies branch for assembly and framework references, resolves the
 * project's folders, and places each resource under a folder path made relative to baseDir. Nodes
 * go through the overridden BuildNode, which walks the path into folder nodes and then nests
 * dependent files under their owners: WPF code-behind under its XAML node, and designer or
 * resource files under their form node in other projects. Nodes still without an image get the
 * file's associated icon, cached per extension in standardIcons.
 */
using System;
using System.IO;
using System.Windows.Forms;

using Veldevik.Common;
using Veldevik.Common.Projects.DotNet;

using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Implements a custom treeview-based project explorer for .NET projects.
    /// </summary>
    public class DotNetProjectExplorer : ProjectExplorer
    {
        /// <summary>
        /// Project image index in the tree view.
        /// </summary>
        protected const int ProjectImageVB = 18;

        /// <summary>
        /// Indices into the tree view's image list; the string constants below are the captions of
        /// the dependency group nodes.
        /// </summary>
        private const int ReferenceImage = 1;
        private const int FormResourceImage = 4;
        private const int WpfFormClassImage = 10;
        private const int DependenciesImage = 16;
        private const int FrameworksImage = 17;
        private const string Dependencies = "Dependencies";
        private const string Frameworks = "Frameworks";
        private const string References = "References";

        /// <summary>
        /// Initializes a new instance of the <see cref="DotNetProjectExplorer"/> class.
        /// </summary>
        public DotNetProjectExplorer()
            : base()
        {
        }

        /// <summary>
        /// Gets .NET project.
        /// </summary>
        protected DotNetProject? Project
        {
            // Null when the loaded project is not a .NET project; BuildSyntaxTree checks this,
            // while BuildNode dereferences it unchecked.
            get => project is DotNetProject ? (DotNetProject)project : null;
        }

        /// <inheritdoc/>
        protected override int GetProjectImageIndex()
        {
            // A language extension of "cs" selects image 0; any other extension gets the VB
            // project image.
            return langExt.Equals("cs") ? 0 : ProjectImageVB;
        }

        /// <inheritdoc/>
        protected override void BuildSyntaxTree(TreeNode root)
        {
            base.BuildSyntaxTree(root);

            // Non-.NET projects keep only the base tree.
            if (Project is null)
                return;

            // also possible call Project.Load() before subtree construction
            TreeNode dependencies = BuildNode(
                root.Nodes, string.Empty, Dependencies, DependenciesImage);

            // Explicit references come before automatic ones, and the References group is created
            // only when the combined list is non-empty.
            var references = Project.References.Concat(Project.AutoReferences).ToArray();

            if (references.Length > 0)
            {
                TreeNode referencesNode = BuildNode(dependencies.Nodes, string.Empty, References, ReferenceImage);

                foreach (DotNetProject.AssemblyReference reference in references)
                {
                    string referenceName = GetReferenceName(reference);
                    TreeNode referenceNode = BuildNode(referencesNode.Nodes, string.Empty, referenceName, ReferenceImage);

                    // A Tag already present on the returned node is kept; otherwise the node
                    // records its reference object.
                    if(referenceNode.Tag == null)
                        referenceNode.Tag = reference;
                }
            }

            // Each framework reference becomes a child of Frameworks, with its assemblies one
            // level below it.
            if (Project.FrameworkReferences.Count > 0)
            {
                TreeNode frameworksNode = BuildNode(dependencies.Nodes, string.Empty, Frameworks, FrameworksImage);

                foreach (DotNetProject.FrameworkReference frameworkRef in Project.FrameworkReferences)
                {
                    TreeNode frameworkRefNode = BuildNode(frameworksNode.Nodes, string.Empty, frameworkRef.Name, FrameworksImage);

                    foreach (DotNetProject.AssemblyReference reference in frameworkRef.Assemblies)
                    {
                        TreeNode referenceNode = BuildNode(frameworkRefNode.Nodes, string.Empty, reference.Name, ReferenceImage);
                        if (referenceNode.Tag == null)
                            referenceNode.Tag = reference;
                    }
                }
            }

            if (Project.Folders.Count > 0)
            {
                foreach (string folder in Project.Folders)
                {
                    // Each folder is resolved under the root through GetFolder, the same call
                    // BuildNode uses for each path segment.
                    GetFolder(root.Nodes, folder);
                }
            }

            foreach (string resource in Project.Resources)
            {
                string fileName = Path.GetFileName(resource);

                // This is necessary for nested items
                string fileNamePath = GetFilePath(resource);

                // Create folder nodes for nested items
                string path = fileNamePath;
                // Without a baseDir, the path from GetFilePath is used unchanged.
                if (!string.IsNullOrEmpty(baseDir))
                {
                    // compute relative part of the path
                    Uri uriProjectExplorerTree = new Uri(baseDir);
                    Uri uriNestedItem = new Uri(fileNamePath);

                    // MakeRelativeUri returns an escaped URI with forward slashes; unescaping
                    // restores characters such as spaces encoded as %20.
                    path = Uri.UnescapeDataString(uriProjectExplorerTree.MakeRelativeUri(uriNestedItem).ToString());
                }

                // A path that climbs above baseDir cannot be mapped to folder nodes, so the
                // resource is placed directly under the root.
                if (path.Contains("../"))
                    path = string.Empty;

                BuildNode(root.Nodes, path, fileName, FormResourceImage);
            }
        }

        /// <inheritdoc/>
        protected override TreeNode BuildNode(TreeNodeCollection nodes, string path, string nodeName, int index, string file)
        {
            // Set on every path below, either by ProcessResourcesNode or by nodes.Add.
            TreeNode result = null!;
            if (path != string.Empty)
            {
                // Both separator styles are split, so "Forms/Dialogs/" descends into Forms, then
                // Dialogs, and stops at the empty trailing segment.
                string[] curpath = path.Split(new char[] { '\\', '/' });

                for (int i = 0; i < curpath.Length; i++)
                {
                    // this is the case when path ends with a path separator
                    if (curpath[i] == string.Empty)
                        break;

                    nodes = GetFolder(nodes, curpath[i]);
                }
            }

            // for .NET we have to place neste resource files deep down in nodes.
            if(!Project!.IsWpf && ProcessResourcesNode(nodes, nodeName, ref result))
                return result;

            // Non-WPF nodes get here only when ProcessResourcesNode did not place them; its own
            // result skips all grouping and image logic.
            if (Project!.IsWpf)
            {
                // A code-behind file such as "MainWindow.xaml.cs" is added as a child of an
                // existing "MainWindow.xaml" node.
                TreeNode? xamlNode = FindXamlNode(nodes, nodeName);
                if (xamlNode is not null)
                {
                    nodes = xamlNode.Nodes;
                }

                result = nodes.Add(nodeName);
                result.Name = nodeName;

                result.ImageIndex = index;
                result.SelectedImageIndex = index;

                if (xamlNode is not null)
                {
                    // The XAML node's Tag is read as its file path; the child points at the
                    // code-behind file in the same directory, opens in code mode, and takes the
                    // form resource image instead of the index passed in.
                    string? xamlFile = xamlNode.Tag as string;
                    result.Tag = new FormNodeData(
                        xamlFile!,
                        Path.Combine(Path.GetDirectoryName(xamlFile)!, nodeName),
                        FormOpenMode.Code);
                    result.ImageIndex = FormResourceImage;
                    result.SelectedImageIndex = FormResourceImage;
                }

                // Covers the opposite order, where the .xaml file arrives after its code-behind
                // sibling.
                ProcessWpfDesignNode(nodes, result);
            }
            else
            {
                TreeNode? formNode = null;
                string formNodeName = nodeName;

                //form designer and resource nodes should be grouped one level deeper
                if(IsResourceNode(nodeName, ref formNodeName) || IsDesignerNode(nodeName, ref formNodeName))
                {
                    // IsResourceNode, or IsDesignerNode only when the first returns false,
                    // supplies the owning form's name through formNodeName; without a matching
                    // form node the file stays at the current folder level.
                    formNode = FindParentFormNode(nodes, formNodeName);

                    if (formNode is not null)
                        nodes = formNode.Nodes;
                }

                result = nodes.Add(nodeName);

                if (formNode is not null)
                {
                    // put innate form's class id to the child designer or resource node tag
                    FormNodeData formData = (FormNodeData)formNode.Tag;
                    // Unlike the WPF branch, the tag carries the parent's FormId, and the file
                    // name is resolved against the form file's directory.
                    result.Tag = new FormNodeData(
                        formData.FormId,
                        Path.Combine(Path.GetDirectoryName(formData.FileName)!, nodeName),
                        FormOpenMode.Code); // designer or resource file
                }

                result.Name = nodeName;

                result.ImageIndex = index;
                result.SelectedImageIndex = index;

                ProcessDesignNode(nodes, result);
            }

            // A negative index means no image was supplied, so the file's extension decides one.
            if (result.ImageIndex < 0)
            {
                string fileExtension = Path.GetExtension(file);

                // An icon is extracted only for the first existing file of each extension; e.g.
                // the first ".txt" file appends its icon at Count - 1 and later ".txt" files reuse
                // that index. A missing file caches nothing and leaves -1.
                if (!standardIcons.TryGetValue(fileExtension, out index))
                {
                    if(File.Exists(file))
                    {
                        System.Drawing.Icon icon = System.Drawing.Icon.ExtractAssociatedIcon(file)!;
                        // The node must already belong to a tree view whose ImageList is set.
                        result.TreeView.ImageList!.Images.Add(icon);
                        index = result.TreeView.ImageList.Images.Count - 1;

                        standardIcons.Add(fileExtension, index);
                    }
                    else
                    {
                        index = -1;
                    }
                }
                
                result.ImageIndex = index;
                result.SelectedImageIndex = index;
            }

            return result;
        }

        private bool IsNugetReference(string reference)
        {
            return reference.StartsWith(StringConsts.NugetPrefix);
        }

        private string GetReferenceName(DotNetProject.AssemblyReference reference)
        {
            // NuGet references are shortened from their Name, all others from their FullName.
            return GetReferenceName(IsNugetReference(reference.FullName) ? reference.Name : reference.FullName);
        }

        private string GetReferenceName(string reference)
        {            
            if(!Path.IsPathRooted(reference))
            {
                // strip Version, Public Key Token
                AssemblyName asm = new(Path.GetFileName(reference));
                if(asm.Version is not null)
                {
                    return asm.Name!; // from assembly name
                }
            }
            // otherwise get the library name without the ".dll" extension and path
            return reference.EndsWith(".dll") ?
                Path.GetFileNameWithoutExtension(reference) : // Ecs3.0: Assembly C:\Program Files (x86)\Reference Assemblies\Microsoft\Framework\Silverlight\v3.0\System.Core.dll -> System.Core
                Path.GetFileName(reference); // Nuget: packages\Microsoft.Net.Http.2.0.20710.0\lib\net40\System.Net.Http.Extensions.dll
        }

        private void ProcessWpfDesignNode(TreeNodeCollection nodes, TreeNode xamlNode)
        {
            // A ".xaml" node looks for the sibling "<name>.xaml.<langExt>" and moves it from its
            // current collection under itself.
            if (xamlNode.Name.EndsWith(".xaml"))
            {
                TreeNode? langNode = FindNode(nodes, string.Format("{0}.{1}", xamlNode.Name, langExt));
                if (langNode is not null)
                {
                    langNode.Remove();
                    xamlNode.Nodes.Add(langNode);
                }
            }
        }

        private TreeNode? FindXamlNode(TreeNodeCollection nodes, string nodeName)
        {
            // Removing the last extension gives the XAML node's name, e.g. "Main.xaml.cs" becomes
            // "Main.xaml"; a found node is also switched to the WPF form class image.
            if (nodeName.EndsWith(langExt) && nodeName.Contains(".xaml"))
            {
                string xamlNodeName = Path.GetFileNameWithoutExtension(nodeName);
                TreeNode? xamlNode = FindNode(nodes, xamlNodeName);
                if (xamlNode is not null)
                {
                    xamlNode.ImageIndex = WpfFormClassImage;
                    return xamlNode;
                }
            }
            return null;
        }
    }
}
