/*
 * Builds a Windows Forms TreeView of a .NET solution, with solution folders, projects, references,
 * folders, files and resources, and nests designer, resource and XAML code-behind files under the
 * file they belong to. UpdateExplorer stores the solution and calls BuildSyntaxTree.
 * BuildSyntaxTree saves the expanded, selected and top nodes by full path, clears and refills the
 * tree, then restores them. BuildProjectNode walks each project, recursing into solution folders,
 * and routes every node through BuildNode, which creates folder chains, groups related files and
 * falls back to shell icons. The fields current, langExt and baseDir are set by BuildProjectNode
 * and read by BuildNode and its helpers, so BuildProjectNode must set them before it adds nodes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

using Veldevik.Common.Projects.DotNet;
using Veldevik.Common;

namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Specifies the mode in which a form is opened.
    /// </summary>
    public enum FormOpenMode { Design, Code };

    /// <summary>
    /// Implements explorer functionality.
    /// </summary>
    public class SolutionExplorer
    {
        /// <summary>
        /// These are positions in the ImageList attached to the tree; shell icons that BuildNode
        /// adds later are appended to that same list.
        /// </summary>
        private const int ProjectImage = 0;
        private const int ReferenceImage = 1;
        private const int PropertiesImage = 2;
        private const int ClassImage = 3;
        private const int FormResourceImage = 4;
        private const int FormClassImage = 5;
        private const int ResourcesImage = 6;
        private const int FolderCloseImage = 7;
        private const int FolderOpenImage = 8;
        private const int ClassImageVB = 9;
        private const int WpfFormClassImage = 10;
        private const int SolutionImage = 11;
        private const int SettingsImage = 12;
        private const int ConfigImage = 13;
        private const int PictureImage = 14;
        private const int TextImage = 15;

        /// <summary>
        /// Tree to fill. While it is null, UpdateExplorer returns without storing the solution.
        /// </summary>
        private TreeView explorer;
        /// <summary>
        /// selectedNode and topNode hold full paths with '*' removed, captured by BeforeRefresh, so
        /// that AfterRefresh can find the matching nodes in the rebuilt tree.
        /// </summary>
        private string selectedNode = string.Empty;
        private string topNode = string.Empty;
        private DotNetSolution solution;
        /// <summary>
        /// Project being built. BuildNode reads its IsWpf, so this must be assigned before any
        /// BuildNode call.
        /// </summary>
        private DotNetProject current;
        /// <summary>
        /// Default extension of the last non-folder project built, without a dot (e.g. "cs"). It is
        /// used to recognise names such as "Form1.Designer.cs" and "Window1.xaml.cs".
        /// </summary>
        private string langExt = string.Empty;
        /// <summary>
        /// Directory of the current project or solution file plus "/". Relative folder paths for
        /// nodes are computed against it.
        /// </summary>
        private string baseDir = string.Empty;
        /// <summary>
        /// Maps a file extension to the index of a shell icon appended to the ImageList, so each
        /// extension's icon is extracted at most once per instance.
        /// </summary>
        private IDictionary<string, int> standardIcons = new Dictionary<string, int>();

        public SolutionExplorer()
        {
        }

        public TreeView ExplorerTree
        {
            get { return explorer; }
            set { explorer = value; }
        }

        /// <summary>
        /// Update explorer and show symbols tree nodes.
        /// </summary>
        /// <param name="solution">Solution to show.</param>
        public void UpdateExplorer(DotNetSolution solution)
        {
            if (explorer == null)
                return;

            this.solution = solution;
            BuildSyntaxTree(explorer);
        }

        /// <summary>
        /// Removes every '*' that marks a modified solution or project, so a saved path still
        /// matches after the modified state changes; e.g. "MySln*\App*\Form1.cs" becomes
        /// "MySln\App\Form1.cs".
        /// </summary>
        private string GetFullPath(TreeNode node)
        {
            return node.FullPath.Replace("*", string.Empty);
        }

        /// <summary>
        /// Collects the full paths of expanded nodes depth-first. Children of collapsed nodes are
        /// not visited, so an expanded node under a collapsed parent is not remembered.
        /// </summary>
        private void BeforeRefresh(IList<string> list, TreeNodeCollection nodes)
        {
            foreach (TreeNode node in nodes)
            {
                if (node.IsExpanded)
                {
                    list.Add(GetFullPath(node));
                    BeforeRefresh(list, node.Nodes);
                }
            }
        }

        /// <summary>
        /// Must run before the nodes are cleared, because it reads the current TopNode and
        /// SelectedNode.
        /// </summary>
        private void BeforeRefresh(IList<string> list)
        {
            topNode = (explorer.TopNode == null) ? string.Empty : GetFullPath(explorer.TopNode);
            selectedNode = (explorer.SelectedNode == null) ? string.Empty : GetFullPath(explorer.SelectedNode);
            list.Clear();
            BeforeRefresh(list, explorer.Nodes);
        }

        /// <summary>
        /// Walks the whole rebuilt tree. node1 and node2 take the first node whose path equals the
        /// saved selected or top path, and every node whose path is in the list is expanded.
        /// list.Contains is a linear search, so the cost grows with the number of expanded nodes
        /// times the number of nodes.
        /// </summary>
        private void AfterRefresh(IList<string> list, TreeNodeCollection nodes, ref TreeNode node1, ref TreeNode node2)
        {
            foreach (TreeNode node in nodes)
            {
                string fullPath = GetFullPath(node);

                if (node1 == null && fullPath == selectedNode)
                    node1 = node;

                if (node2 == null && fullPath == topNode)
                    node2 = node;

                if (list.Contains(fullPath))
                    node.Expand();
                AfterRefresh(list, node.Nodes, ref node1, ref node2);
            }
        }

        /// <summary>
        /// After the saved selection is restored, every root node (the solution node) is expanded
        /// regardless of its saved state, and then the saved top node is scrolled into view.
        /// </summary>
        private void AfterRefresh(IList<string> list)
        {
            TreeNode selNode = null;
            TreeNode treeNode = null;
            AfterRefresh(list, explorer.Nodes, ref selNode, ref treeNode);
            if (selNode != null)
                explorer.SelectedNode = selNode;
            foreach (TreeNode node in explorer.Nodes)
                node.Expand();
            if (treeNode != null)
                treeNode.EnsureVisible();
        }

        /// <summary>
        /// Extension matching is case-sensitive, so "LOGO.PNG" does not count as an image.
        /// </summary>
        private bool IsImageFile(string fileName)
        {
            return fileName.EndsWith(".png") || fileName.EndsWith(".jpg") || fileName.EndsWith(".jpeg") ||
                fileName.EndsWith(".gif") || fileName.EndsWith(".bmp") || fileName.EndsWith(".tiff") || fileName.EndsWith(".jpe");
        }

        /// <summary>
        /// Returns -1 when no rule matches, and BuildNode then looks for a shell icon. The
        /// "Designer." test runs before the plain language test, so "Form1.Designer.cs" gets
        /// FormResourceImage rather than ClassImage. Any language extension other than "cs" gets
        /// ClassImageVB.
        /// </summary>
        private int GetImageIndex(string fileName)
        {
            int icon = -1;
            if (IsImageFile(fileName))
                return PictureImage;

            // *.txt file
            if (fileName.EndsWith(".txt"))
                return TextImage;

            // *.settings file
            if (fileName.EndsWith(".settings"))
                return SettingsImage;

            // *.config file
            if (fileName.EndsWith(".config"))
                return ConfigImage;

            // *.Designer.cs file
            if (fileName.EndsWith("Designer." + langExt))
                return FormResourceImage;

            // *.cs file
            if (fileName.EndsWith("." + langExt))
            {
                if (langExt.Equals("cs"))
                    return ClassImage;
                else
                    return ClassImageVB;
            }

            return icon;
        }

        /// <summary>
        /// Strips at most two extensions to get the base form name: "Form1.resx" gives "Form1", and
        /// "Form1.ru.resx" gives "Form1.ru" and then "Form1". newName is left untouched when the
        /// method returns false.
        /// </summary>
        private bool IsResourceNode(string nodeName, ref string newName)
        {
            if (nodeName.EndsWith(".resx"))
            {
                newName = Path.GetFileNameWithoutExtension(nodeName);
                if (newName.Contains("."))
                    newName = Path.GetFileNameWithoutExtension(newName);
                return true;
            }

            return false;
        }

        /// <summary>
        /// With langExt "cs", "Form1.Designer.cs" gives newName "Form1". Replace removes every
        /// occurrence of the suffix, not only the trailing one.
        /// </summary>
        private bool IsDesignerNode(string nodeName, ref string newName)
        {
            string designerSuffix = string.Format(".Designer.{0}", langExt);
            if (nodeName.EndsWith(designerSuffix))
            {
                newName = nodeName.Replace(designerSuffix, string.Empty);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the directory followed by "/", or an empty string when the file has no directory
        /// part.
        /// </summary>
        private string GetFilePath(string file)
        {
            string dir = Path.GetDirectoryName(file);
            if (dir != string.Empty)
                dir = dir + "/";

            return dir;
        }

        private string GetReferenceName(string reference)
        {
            if (!Path.IsPathRooted(reference))
            {
                AssemblyName asm = new AssemblyName(Path.GetFileName(reference));
                if (asm.Version != null)
                    return asm.Name;
            }

            if (reference.EndsWith(".dll"))
                return Path.GetFileNameWithoutExtension(reference);
            return Path.GetFileName(reference);
        }

        /// <summary>
        /// A solution folder becomes a folder node holding its child projects and its solution
        /// items. A real project gets a node with References, folders, files and resources.
        /// isDefault makes the node bold.
        /// </summary>
        private void BuildProjectNode(TreeNodeCollection nodes, DotNetProject project, bool isDefault)
        {
            if (project == null)
                return;
  
            current = project;

            if (project.IsFolder)
            {
                string nodeName = project.ProjectName;
                TreeNode node = BuildNode(nodes, string.Empty, nodeName, FolderCloseImage);
                if (isDefault)
                {
                    node.NodeFont = new Font(explorer.Font.Name, explorer.Font.Size, FontStyle.Bold);
                }

                node.Tag = project;

                foreach (DotNetProject sub in project.SolutionSettings.Nodes)
                    BuildProjectNode(node.Nodes, sub, false);

                // Solution items resolve against the solution file's directory. baseDir is
                // assigned after the recursion above, because building sub-projects overwrites it.
                baseDir = Path.GetDirectoryName(solution.SolutionFileName) + "/";
                foreach (string item in project.SolutionItems)
                {
                    string name = Path.GetFileName(item);
                    string full = Path.IsPathRooted(item) ?
                        item : Path.GetFullPath(Path.Combine(baseDir, item));
                    string dir = GetFilePath(full);
                    string path = string.Empty;
                    Uri baseUri = new Uri(baseDir);

                    // Only items inside the solution directory get a folder path. For example,
                    // "C:/Sln/docs/" against "C:/Sln/" gives "docs/". Anything outside yields
                    // "../" and is placed directly under the folder node. UnescapeDataString turns
                    // "%20" back into spaces.
                    if (Path.IsPathRooted(dir))
                    {
                        Uri directory = new Uri(dir);
                        path = Uri.UnescapeDataString(
                        baseUri.MakeRelativeUri(directory).ToString());
                        if (path.Contains("../"))
                            path = string.Empty;
                    }

                    TreeNode firstNode = BuildNode(node.Nodes, path, name, GetImageIndex(name), full);
                    // BuildNode may already have set a FormNodeData tag, which is kept. Otherwise
                    // the tag is the full path, and FindParentFormNode later reads that path as a
                    // string.
                    if (firstNode.Tag == null)
                        firstNode.Tag = full;
                }
            }
            else
            {
                baseDir = Path.GetDirectoryName(project.ProjectFileName) + "/";
                langExt = project != null ?
                    project.DefaultExtension : string.Empty;
                // The "*" marks a modified project. GetFullPath strips it, so the expansion state
                // survives.
                string projectName = project.IsModified ?
                    project.ProjectName + "*" : project.ProjectName;
                TreeNode treeNode = BuildNode(nodes, string.Empty, projectName, ProjectImage);
                if (isDefault)
                {
                    treeNode.NodeFont = new Font(explorer.Font.Name, explorer.Font.Size, FontStyle.Bold);
                }

                treeNode.Tag = project;

                // The References node is created only when the project has assembly or project
                // references.
                if (project.References.Count > 0 || project.ProjectReferences.Count > 0)
                {
                    TreeNode refNode = BuildNode(treeNode.Nodes, string.Empty, "References", ReferenceImage);
                    foreach (DotNetProject.AssemblyReference item in project.References)
                    {
                        string text = GetReferenceName(item.FullName);
                        TreeNode node = BuildNode(refNode.Nodes, string.Empty, text, ReferenceImage);
                        if (node.Tag == null)
                            node.Tag = item;
                    }

                    foreach (DotNetProject.ProjectReference item in project.ProjectReferences)
                    {
                        // A project reference without a name falls back to its file name, so
                        // "..\Lib\Lib.csproj" shows as "Lib".
                        string text = string.IsNullOrEmpty(item.ProjectName) && !string.IsNullOrEmpty(item.ProjectPath) ?
                            Path.GetFileNameWithoutExtension(item.ProjectPath) :
                                item.ProjectName;
                        TreeNode node = BuildNode(refNode.Nodes, string.Empty, text, ReferenceImage);
                        if (node.Tag == null)
                            node.Tag = item;
                    }
                }

                // Explicit folders are created first so empty folders still appear. GetFolder
                // handles a single level, so each entry becomes one node under the project named
                // by the whole string.
                if (project.Folders.Count > 0)
                {
                    foreach (string item in project.Folders)
                        GetFolder(treeNode.Nodes, item);
                }

                // FileComparer sorts by file name without directory, so "Form1.cs" precedes
                // "Form1.resx" and "Form1.Designer.cs". When those later files are added,
                // BuildNode finds the code file already in the tree and nests them under it.
                List<string> files = project.Files.ToList();
                files.Sort(new FileComparer(langExt));
                
                foreach (string item in files)
                {
                    string name = Path.GetFileName(item);
                    string dir = GetFilePath(item);
                    // As with solution items, files outside the project directory produce "../"
                    // and land directly under the project node.
                    Uri baseUri = new Uri(baseDir);
                    Uri directory = new Uri(dir);
                    string path = Uri.UnescapeDataString(
                        baseUri.MakeRelativeUri(directory).ToString());
                    if (path.Contains("../"))
                        path = string.Empty;
                    TreeNode firstNode = BuildNode(treeNode.Nodes, path, name, GetImageIndex(name), item);
                    if (firstNode.Tag == null)
                        firstNode.Tag = item;
                }

                // Resources always get FormResourceImage and no file path, so the shell-icon
                // fallback in BuildNode never applies to them.
                foreach (string item in project.Resources)
                {
                    string name = Path.GetFileName(item);
                    string dir = GetFilePath(item);
                    Uri baseUri = new Uri(baseDir);
                    Uri directory = new Uri(dir);
                    string path = Uri.UnescapeDataString(
                        baseUri.MakeRelativeUri(directory).ToString());
                    if (path.Contains("../"))
                        path = string.Empty;
                    BuildNode(treeNode.Nodes, path, name, FormResourceImage);
                }
            }
        }

        /// <summary>
        /// The finally block restores expansion and selection, sorts and ends the update even if
        /// building throws. The tree is also cleared when there is no solution or it has no
        /// projects.
        /// </summary>
        private void BuildSyntaxTree(TreeView treeView)
        {
            IList<string> list = new List<string>();

            treeView.BeginUpdate();
            BeforeRefresh(list);
            try
            {
                treeView.Nodes.Clear();
                if (solution != null && solution.HasProjects)
                {
                    string solutionName = (solution.IsModified) ?
                        solution.SolutionName + "*" : solution.SolutionName;
                    TreeNode solutionNode = BuildSolutionNode(treeView.Nodes, string.Empty, solutionName, SolutionImage);

                    foreach (DotNetProject project in solution.Projects)
                    {
                        // Only top-level projects are added here. Projects with a Parent are
                        // reached through the recursion of their solution folder.
                        if (project.Parent == null)
                            BuildProjectNode(solutionNode.Nodes, project, project == solution.DefaultProject);
                    }
                }
            }
            finally
            {
                AfterRefresh(list);
                // TreeView.Sort orders every level by node text. The FileComparer order therefore
                // only affects how nodes are grouped, not how they are finally displayed.
                treeView.Sort();
                treeView.EndUpdate();
            }
        }

        /// <summary>
        /// Returns image index for the specified folder.
        /// </summary>
        /// <param name="folderName">Name of the folder.</param>
        /// <returns>Image index.</returns>
        private int FolderIcon(string folderName)
        {
            // The match is case-sensitive, so only a folder named exactly "Properties" gets the
            // properties icon.
            if (folderName.Equals("Properties"))
                return PropertiesImage;

            return FolderCloseImage;
        }

        /// <summary>
        /// Looks up a child by key. TreeNodeCollection key lookup ignores case, so "Src" and "src"
        /// share one folder node. A new folder is tagged with StringConsts.FolderNode, and its
        /// child collection is returned so that callers descend one level per call.
        /// </summary>
        private TreeNodeCollection GetFolder(TreeNodeCollection nodes, string folderName)
        {
            int index = nodes.IndexOfKey(folderName);
            if (index >= 0)
                return nodes[index].Nodes;

            TreeNode folderNode = nodes.Add(folderName);
            folderNode.Name = folderName;
            folderNode.ImageIndex = FolderIcon(folderName);
            folderNode.SelectedImageIndex = folderNode.ImageIndex;
            folderNode.Tag = StringConsts.FolderNode;

            return folderNode.Nodes;
        }

        /// <summary>
        /// Returns null when no child has this key; the lookup ignores case.
        /// </summary>
        private TreeNode FindNode(TreeNodeCollection nodes, string nodeName)
        {
            int index = nodes.IndexOfKey(nodeName);
            if (index >= 0)
                return nodes[index];
            return null;
        }

        /// <summary>
        /// Finds the first node whose text without extension equals nodeName (case-sensitive) and
        /// marks it as a form. The first time, while its Tag is still the plain file path, it gains
        /// a child named e.g. "Form1" that opens in Code mode, and its own tag becomes Design-mode
        /// FormNodeData. Later calls see a non-string Tag and add nothing.
        /// </summary>
        private TreeNode FindParentFormNode(TreeNodeCollection nodes, string nodeName)
        {
            for (int i = 0; i < nodes.Count; i++)
            {
                TreeNode node = nodes[i];

                string newName = Path.GetFileNameWithoutExtension(node.Text);
                if (newName.Equals(nodeName))
                {
                    node.ImageIndex = FormClassImage;
                    node.SelectedImageIndex = FormClassImage;

                    string file = node.Tag as string;
                    if (file != null)
                    {
                        if (node.Nodes.Count == 0)
                        {
                            TreeNode subNode = node.Nodes.Add(nodeName);
                            subNode.Tag = new FormNodeData(file, file, FormOpenMode.Code);
                            int imageIndex = GetImageIndex(file);
                            subNode.ImageIndex = imageIndex;
                            subNode.SelectedImageIndex = imageIndex;
                        }

                        node.Tag = new FormNodeData(file, file, FormOpenMode.Design);
                    }

                    return node;
                }
            }

            return null;
        }

        /// <summary>
        /// Only "Resources.resx", and only when "Resources.Designer.&lt;ext&gt;" is already in the
        /// same collection: the designer node is moved under a new Resources.resx node. Returning
        /// true makes BuildNode return this node at once. If the designer file has not been added
        /// yet, nothing is grouped and false is returned.
        /// </summary>
        private bool ProcessResourcesNode(TreeNodeCollection nodes, string nodeName, ref TreeNode node)
        {
            bool result = false;

            if (nodeName.Equals("Resources.resx"))
            {
                TreeNode node1 = FindNode(nodes, "Resources.Designer." + langExt);
                if (node1 != null)
                {
                    node1.Remove();
                    node = nodes.Add(nodeName);
                    node.Name = nodeName;
                    node.ImageIndex = ResourcesImage;
                    node.SelectedImageIndex = ResourcesImage;
                    node.Nodes.Add(node1);
                    node1.ImageIndex = FormResourceImage;
                    node1.SelectedImageIndex = FormResourceImage;
                    return true;
                }
            }

            return result;
        }

        /// <summary>
        /// Handles a designer file added before its code file: when "X.cs" is added, an existing
        /// "X.Designer.cs" sibling is moved beneath it. Any name containing "Designer" is skipped.
        /// </summary>
        private void ProcessDesignNode(TreeNodeCollection nodes, TreeNode node)
        {
            if (node.Name.EndsWith(langExt) && !node.Name.Contains("Designer"))
            {
                string designerName = Path.GetFileNameWithoutExtension(node.Name);
                TreeNode resourceNode = FindNode(nodes, designerName + ".Designer." + langExt);
                if (resourceNode != null)
                {
                    resourceNode.Remove();
                    node.Nodes.Add(resourceNode);
                }
            }
        }
        
        /// <summary>
        /// When "X.xaml" is added, an existing "X.xaml.cs" sibling is moved beneath it, which
        /// covers code-behind added first.
        /// </summary>
        private void ProcessWpfDesignNode(TreeNodeCollection nodes, TreeNode xamlNode)
        {
            if (xamlNode.Name.EndsWith(".xaml")) 
            {
                TreeNode resourceNode = FindNode(nodes, string.Format("{0}.{1}", xamlNode.Name, langExt));
                if (resourceNode != null)
                {
                    resourceNode.Remove();
                    xamlNode.Nodes.Add(resourceNode);
                }
            }
        }

        /// <summary>
        /// For "Window1.xaml.cs", this finds the "Window1.xaml" node and gives it the WPF form
        /// icon, so the code-behind can be nested under it. Only ImageIndex changes here, not
        /// SelectedImageIndex.
        /// </summary>
        private TreeNode FindXamlNode(TreeNodeCollection nodes, string nodeName)
        {
            if (nodeName.EndsWith(langExt) && nodeName.Contains(".xaml"))
            {
                string designerName = Path.GetFileNameWithoutExtension(nodeName);
                TreeNode resourceNode = FindNode(nodes, designerName);
                if (resourceNode != null)
                {
                    resourceNode.ImageIndex = WpfFormClassImage; 
                    return resourceNode;
                }
            }

            return null;
        }

        /// <summary>
        /// The node is tagged with the solution itself rather than with a project.
        /// </summary>
        private TreeNode BuildSolutionNode(TreeNodeCollection nodes, string path, string nodeName, int index)
        {
            TreeNode treeNode = null;
            
            treeNode = nodes.Add(nodeName);
            treeNode.Name = nodeName;
            treeNode.ImageIndex = index;
            treeNode.SelectedImageIndex = index;
            treeNode.Tag = solution;
            
            return treeNode;
        }

        /// <summary>
        /// Add node to syntax tree.
        /// </summary>
        /// <param name="nodes">Collection to add node to.</param>
        /// <param name="path">Relative folder path of the node.</param>
        /// <param name="nodeName">Name of the node.</param>
        /// <param name="index">Image index of the node.</param>
        /// <returns>Added node.</returns>
        private TreeNode BuildNode(TreeNodeCollection nodes, string path, string nodeName, int index)
        {
            return BuildNode(nodes, path, nodeName, index, string.Empty);
        }

        /// <summary>
        /// Adds one node under its folder chain and applies the grouping rules. For WPF projects
        /// this means nesting code-behind under its XAML file; otherwise it nests resource and
        /// designer files under their form. Nodes still without an icon get the shell icon of their
        /// file.
        /// </summary>
        private TreeNode BuildNode(TreeNodeCollection nodes, string path, string nodeName, int index, string file)
        {
            TreeNode treeNode = null;
            if (path != string.Empty)
            {
                // "Sub/Inner/" splits into "Sub", "Inner" and "". The loop stops at the first
                // empty segment, and each earlier segment is found or created by GetFolder.
                string[] dirs = path.Split(new char[] { '\\', '/'});
                for (int i = 0; i < dirs.Length; i++)
                {
                    if (dirs[i] == string.Empty)
                        break;
                    nodes = GetFolder(nodes, dirs[i]);
                }
            }

            if (!current.IsWpf && ProcessResourcesNode(nodes, nodeName, ref treeNode))
                return treeNode;

            if (current.IsWpf)
            {
                TreeNode xamlNode = FindXamlNode(nodes, nodeName);
                if (xamlNode != null)
                    nodes = xamlNode.Nodes;
                treeNode = nodes.Add(nodeName);
                treeNode.Name = nodeName;
                treeNode.ImageIndex = index;
                treeNode.SelectedImageIndex = index;
                if (xamlNode != null)
                {
                    // The form id is the XAML file's path, and the code file is taken to sit in
                    // the same directory as the XAML file.
                    string xamlFile = xamlNode.Tag as string;
                    treeNode.Tag = new FormNodeData(xamlFile, Path.Combine(Path.GetDirectoryName(xamlFile), nodeName), FormOpenMode.Code);
                    treeNode.ImageIndex = FormResourceImage;
                    treeNode.SelectedImageIndex = FormResourceImage;
                }
                ProcessWpfDesignNode(nodes, treeNode);
            }
            else
            {
                TreeNode parent = null;
                string newName = nodeName;
                // IsResourceNode is tried first, so a ".resx" never reaches the designer check.
                // Either way, newName becomes the base form name: "Form1.Designer.cs" and
                // "Form1.resx" both give "Form1".
                if (IsResourceNode(nodeName, ref newName) || IsDesignerNode(nodeName, ref newName))
                {
                    parent = FindParentFormNode(nodes, newName);
                    if (parent != null)
                        nodes = parent.Nodes;
                }

                treeNode = nodes.Add(nodeName);
                if (parent != null)
                {
                    FormNodeData data = (FormNodeData)parent.Tag;
                    // The child gets the parent's form id and a path in the parent file's
                    // directory, and opens in Code mode.
                    treeNode.Tag = new FormNodeData(data.FormId, Path.Combine(Path.GetDirectoryName(data.FileName), nodeName), FormOpenMode.Code);
                }
                treeNode.Name = nodeName;
                treeNode.ImageIndex = index;
                treeNode.SelectedImageIndex = index;
                ProcessDesignNode(nodes, treeNode);
            }

            // For unknown types, the extension is first looked up in the cache. On a miss, the
            // icon of an existing file is extracted and appended. For example, if the list holds
            // 16 images, the first existing ".json" file gets index 16 and later ".json" files
            // reuse it. A missing file keeps -1 and is not cached, so the next file with that
            // extension tries again.
            if (treeNode.ImageIndex < 0)
            {
                string ext = Path.GetExtension(file);
                if (!standardIcons.TryGetValue(ext, out index))
                {
                    if (File.Exists(file))
                    {
                        Icon icon = Icon.ExtractAssociatedIcon(file);
                        treeNode.TreeView.ImageList.Images.Add(icon);
                        index = treeNode.TreeView.ImageList.Images.Count - 1;
                        standardIcons.Add(ext, index);
                    }
                    else
                        index = -1;
                }

                treeNode.ImageIndex = index;
                treeNode.SelectedImageIndex = index;
            }

            return treeNode;
        }

        /// <summary>
        /// Orders files by name without directory and last extension, ignoring case. Ties are
        /// broken by extension, where the plain language extension counts as empty so the code file
        /// comes first. For example, with "cs", "Form1.cs" and "Form1.resx" tie on "Form1", and ""
        /// sorts before ".resx".
        /// </summary>
        internal class FileComparer : IComparer<string>
        {
            private string langExt;
            public FileComparer(string langExt)
            {
                this.langExt = langExt;
            }

            public int Compare(string x, string y)
            {
                string xName = Path.GetFileNameWithoutExtension(x);
                string yName = Path.GetFileNameWithoutExtension(y);
                int result = string.Compare(xName, yName, StringComparison.OrdinalIgnoreCase);
                if (result == 0)
                {
                    string xExtension = GetExtension(x);
                    string yExtension = GetExtension(y);
                    result = string.Compare(xExtension, yExtension, StringComparison.OrdinalIgnoreCase);
                }

                return result;
            }

            /// <summary>
            /// ".Designer.&lt;ext&gt;" is treated as one extension, and the plain language
            /// extension becomes empty. For example, "Form1.Designer.cs" gives ".Designer.cs" and
            /// "Form1.cs" gives "".
            /// </summary>
            private string GetExtension(string file)
            {
                string ext = Path.GetExtension(file);

                string desigExt = string.Format(".Designer.{0}", langExt);

                if (file.EndsWith(desigExt))
                    ext = desigExt;
                else if (ext == "." + langExt)
                    return string.Empty;
                return ext;
            }
        }
    }
}
