/*
 * Fills a WinForms TreeView with a project's files, placing each under folder nodes built from its
 * path relative to the project file's directory and nesting designer and resource files beneath
 * the matching code or form file. UpdateExplorer stores the project and its default extension,
 * then the tree rebuild records which nodes were expanded, selected and at the top, clears and
 * refills the nodes, and restores that view by matching full paths. The file list is first sorted
 * with FileComparer so a code file is added before its companions, which lets each later companion
 * find its parent node. NodeSorter then orders the finished tree.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Veldevik.Common;
using Veldevik.Common.Projects;

namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Most steps are virtual, so a subclass can change icons, grouping or folder handling while
    /// keeping the same rebuild sequence.
    /// </summary>
    public class ProjectExplorer
    {
        /// <summary>
        /// Image indexes refer to the ImageList attached to the TreeView; a negative index from
        /// GetImageIndex means no fixed icon and triggers the shell-icon fallback in BuildNode.
        /// </summary>
        protected const int ProjectImage = 0;
        protected Project project;
        private const int PropertiesImage = 2;
        private const int ClassImage = 3;
        private const int FormResourceImage = 4;
        private const int FormClassImage = 5;
        private const int ResourcesImage = 6;
        private const int FolderCloseImage = 7;
        private const int ClassImageVB = 9;
        private const int SettingsImage = 12;
        private const int ConfigImage = 13;
        private const int PictureImage = 14;
        private const int TextImage = 15;
        private TreeView explorer;
        protected string langExt = string.Empty;
        protected string baseDir = string.Empty;
        /// <summary>
        /// Caches extension to ImageList index for icons extracted from files, so each extension's
        /// icon is added to the ImageList only once.
        /// </summary>
        protected IDictionary<string, int> standardIcons = new Dictionary<string, int>();
        /// <summary>
        /// Full paths, with asterisks removed, captured by BeforeRefresh and matched again by
        /// AfterRefresh after the nodes are rebuilt.
        /// </summary>
        private string selectedNode = string.Empty;
        private string topNode = string.Empty;

        public ProjectExplorer()
        {
        }

        public TreeView ExplorerTree
        {
            get { return explorer; }
            // Installing NodeSorter here means every later TreeView.Sort call, including the one
            // at the end of a rebuild, uses its ordering.
            set
            {
                explorer = value;
                if (explorer != null)
                {
                    explorer.TreeViewNodeSorter = new NodeSorter();
                }
            }
        }

        /// <summary>
        /// A Project tag answers through its IsFolder flag; otherwise only a string tag equal to
        /// the literal below counts as a folder.
        /// </summary>
        public static bool IsFolderNode(TreeNode node)
        {
            if (node.Tag != null && node.Tag is Project)
            {
                return ((Project)node.Tag).IsFolder;
            }

            return node.Tag != null && node.Tag is string && ((string)node.Tag).Equals("FoderNode");
        }

        /// <summary>
        /// A FormNodeData tag yields its FileName, a folder marker yields an empty string, and any
        /// other non-string tag yields null.
        /// </summary>
        public static string GetFileNameFromNode(TreeNode node)
        {
            object tag = node.Tag;
            string fileName = (tag is FormNodeData data) ? data.FileName : tag as string;
            return (string.Compare(fileName, StringConsts.FolderNode) == 0) ? string.Empty : fileName;
        }

        /// <summary>
        /// A null node is accepted because the null-conditional leaves the tag, and so the string,
        /// null.
        /// </summary>
        public static bool IsProjectFolder(TreeNode node)
        {
            object tag = node?.Tag;
            string str = tag as string;
            return string.Compare(str, StringConsts.FolderNode) == 0;
        }

        /// <summary>
        /// With no tree attached the project is not stored either, so a later tree assignment needs
        /// another call to show it.
        /// </summary>
        public virtual void UpdateExplorer(Project project)
        {
            if (explorer == null)
            {
                return;
            }

            this.project = project;
            langExt = (project != null) ? project.DefaultExtension : string.Empty;
            BuildSyntaxTree(explorer);
        }

        protected virtual int GetProjectImageIndex()
        {
            return ProjectImage;
        }

        /// <summary>
        /// BeforeRefresh must run before Clear because it reads the current nodes; the finally
        /// block restores view state, sorts and ends the update even if building throws.
        /// </summary>
        protected virtual void BuildSyntaxTree(TreeView treeView)
        {
            IList<string> list = new List<string>();
            treeView.BeginUpdate();
            BeforeRefresh(list);
            try
            {
                treeView.Nodes.Clear();
                if ((project != null))
                {
                    // The trailing slash makes Uri treat baseDir as a directory; without it
                    // MakeRelativeUri would drop the last folder and produce wrong relative paths.
                    baseDir = Path.GetDirectoryName(project.ProjectFileName);
                    if (!string.IsNullOrEmpty(baseDir))
                    {
                        baseDir += "/";
                    }

                    // The asterisk marks unsaved changes; GetFullPath strips it so saved paths
                    // still match after the modified state changes.
                    string projectName = project.IsModified ? project.ProjectName + "*" : project.ProjectName;
                    TreeNode root = BuildNode(treeView.Nodes, string.Empty, projectName, GetProjectImageIndex());
                    root.Tag = project;
                    BuildSyntaxTree(root);
                }
            }
            finally
            {
                AfterRefresh(list);
                treeView.Sort();
                treeView.EndUpdate();
            }
        }

        protected virtual void BuildSyntaxTree(TreeNode root)
        {
            // FileComparer puts Main.cs before Main.resx (same name, code extension maps to empty)
            // and both before Main.Designer.cs (name "Main" sorts before "Main.Designer"), so the
            // parent exists before its companions are added.
            List<string> filesList = project.Files.ToList();
            filesList.Sort(new FileComparer(langExt));

            foreach (string file in filesList)
            {
                string nodeName = Path.GetFileName(file);
                string path = GetFilePath(file);
                string pathFrom = path;
                if (!string.IsNullOrEmpty(baseDir))
                {
                    // Example: baseDir "C:\proj/" and path "C:\proj\Forms/" give the relative
                    // "Forms/"; unescaping turns the %20 that Uri inserts for spaces back into
                    // spaces.
                    Uri uri1 = new Uri(baseDir);
                    Uri uri2 = new Uri(path);
                    pathFrom = Uri.UnescapeDataString(uri1.MakeRelativeUri(uri2).ToString());
                }

                // Files outside the project directory are placed directly under the root rather
                // than under "../" folder nodes.
                if (pathFrom.Contains("../"))
                {
                    pathFrom = string.Empty;
                }

                // The file path is passed so the shell-icon fallback can read the file; the plain
                // path becomes the tag only when BuildNode did not already attach FormNodeData.
                TreeNode node = BuildNode(root.Nodes, pathFrom, nodeName, GetImageIndex(nodeName), file);
                if (node.Tag == null)
                {
                    node.Tag = file;
                }
            }
        }

        protected virtual TreeNode BuildNode(TreeNodeCollection nodes, string path, string nodeName, int index)
        {
            return BuildNode(nodes, path, nodeName, index, string.Empty);
        }

        /// <summary>
        /// Walks or creates one folder node per path segment, stopping at the first empty segment;
        /// "Forms/Sub/" splits into "Forms", "Sub" and a trailing empty entry.
        /// </summary>
        protected virtual TreeNode BuildNode(TreeNodeCollection nodes, string path, string nodeName, int index, string file)
        {
            TreeNode node = null;
            if (path != string.Empty)
            {
                string[] nodePathArray = path.Split('\\', '/');
                for (int i = 0; i < nodePathArray.Length; i++)
                {
                    if (nodePathArray[i] == string.Empty)
                    {
                        break;
                    }
                    nodes = GetFolder(nodes, nodePathArray[i]);
                }
            }

            TreeNode parentNode = null;
            string newName = nodeName;
            // newName receives the form's base name, e.g. "Main.Designer.cs" and "Main.resx" both
            // give "Main"; IsDesignerNode runs only when the resx test fails.
            if (IsResourceNode(nodeName, ref newName) || IsDesignerNode(nodeName, ref newName))
            {
                parentNode = FindParentFormNode(nodes, newName);
                if (parentNode != null)
                {
                    nodes = parentNode.Nodes;
                }
            }

            // Add(text) sets no key, so Name is assigned below to make IndexOfKey lookups find
            // this node.
            node = nodes.Add(nodeName);
            if (parentNode != null)
            {
                FormNodeData parentData = (FormNodeData)parentNode.Tag;
                // A companion of a form keeps the form's FormId and records its own file as a
                // sibling of the form's file, opened in code mode.
                node.Tag = new FormNodeData(
                    parentData.FormId,
                    Path.Combine(Path.GetDirectoryName(parentData.FileName), nodeName),
                    FormOpenMode.Code);
            }

            node.Name = nodeName;
            node.ImageIndex = index;
            node.SelectedImageIndex = index;
            // Handles the reverse order as well: a designer file added earlier is moved under this
            // code node if it matches.
            ProcessDesignNode(nodes, node);

            // by default we'll use the standard file icon
            if (node.ImageIndex < 0)
            {
                string extension = Path.GetExtension(file);
                if (!standardIcons.TryGetValue(extension, out index))
                {
                    if (File.Exists(file))
                    {
                        Icon icon = Icon.ExtractAssociatedIcon(file);
                        node.TreeView.ImageList.Images.Add(icon);
                        index = node.TreeView.ImageList.Images.Count - 1;
                        standardIcons.Add(extension, index);
                    }
                    else
                    {
                        index = -1;
                    }
                }

                node.ImageIndex = index;
                node.SelectedImageIndex = index;
            }

            return node;
        }

        /// <summary>
        /// FullPath joins node texts with the tree's path separator; removing "*" keeps paths
        /// stable whether or not the project is marked modified.
        /// </summary>
        protected string GetFullPath(TreeNode node)
        {
            return node.FullPath.Replace("*", string.Empty);
        }

        /// <summary>
        /// Only expanded nodes are recorded and descended into, so the collapsed children of a
        /// collapsed node are never stored.
        /// </summary>
        protected virtual void BeforeRefresh(IList<string> list, TreeNodeCollection nodes)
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
        /// Captures the top and selected node paths and clears the list, so the list reflects only
        /// the current tree.
        /// </summary>
        protected virtual void BeforeRefresh(IList<string> list)
        {
            topNode = (explorer.TopNode != null) ? GetFullPath(explorer.TopNode) : string.Empty;
            selectedNode = (explorer.SelectedNode != null) ? GetFullPath(explorer.SelectedNode) : string.Empty;
            list.Clear();
            BeforeRefresh(list, explorer.Nodes);
        }

        /// <summary>
        /// The null checks keep the first match in depth-first order, so with duplicate paths the
        /// earlier node is chosen.
        /// </summary>
        protected virtual void AfterRefresh(IList<string> list, TreeNodeCollection nodes, ref TreeNode selNode, ref TreeNode treeNode)
        {
            foreach (TreeNode node in nodes)
            {
                string path = GetFullPath(node);
                if ((selNode == null) && path == selectedNode)
                {
                    selNode = node;
                }

                if (treeNode == null && path == topNode)
                {
                    treeNode = node;
                }

                if (list.Contains(path))
                {
                    node.Expand();
                }

                AfterRefresh(list, node.Nodes, ref selNode, ref treeNode);
            }
        }

        /// <summary>
        /// Root nodes are expanded afterwards whether or not they were recorded, so the project
        /// node is always open after a rebuild.
        /// </summary>
        protected virtual void AfterRefresh(IList<string> list)
        {
            TreeNode top = null, sel = null;
            AfterRefresh(list, explorer.Nodes, ref sel, ref top);
            if (sel != null)
            {
                explorer.SelectedNode = sel;
            }

            foreach (TreeNode node in explorer.Nodes)
            {
                node.Expand();
            }

            // Restoring the top node shouldn't be higher priority than the selected node
            if (top != null)
            {
                top.EnsureVisible();
            }
        }

        /// <summary>
        /// EndsWith here is case-sensitive, so an upper-case extension such as ".PNG" does not
        /// count as an image.
        /// </summary>
        protected virtual bool IsImageFile(string fileName)
        {
            return fileName.EndsWith(".png") ||
                fileName.EndsWith(".jpg") ||
                fileName.EndsWith(".jpeg") ||
                fileName.EndsWith(".gif") ||
                fileName.EndsWith(".bmp") ||
                fileName.EndsWith(".tiff") ||
                fileName.EndsWith(".jpe");
        }

        /// <summary>
        /// Order matters: "Designer.{ext}" is tested before ".{ext}" so designer files get the
        /// resource icon; any default extension other than "cs" gets the VB class icon.
        /// </summary>
        protected virtual int GetImageIndex(string fileName)
        {
            int index = -1;
            if (IsImageFile(fileName))
            {
                return PictureImage;
            }
            else if (fileName.EndsWith(".txt"))
            {
                return TextImage;
            }
            else if (fileName.EndsWith(".settings"))
            {
                return SettingsImage;
            }
            else if (fileName.EndsWith(".config"))
            {
                return ConfigImage;
            }
            else if (fileName.EndsWith($"Designer.{langExt}"))
            {
                return FormResourceImage;
            }
            else if (fileName.EndsWith($".{langExt}"))
            {
                return langExt.Equals("cs") ? ClassImage : ClassImageVB;
            }

            return index;
        }

        /// <summary>
        /// Strips at most two extensions: "Main.de.resx" gives "Main.de" and then "Main", but
        /// "A.b.c.resx" stops at "A.b".
        /// </summary>
        protected virtual bool IsResourceNode(string nodeName, ref string newName)
        {
            if (nodeName.EndsWith(".resx"))
            {
                newName = Path.GetFileNameWithoutExtension(nodeName);
                if (newName.Contains("."))
                {
                    newName = Path.GetFileNameWithoutExtension(newName);
                }

                return true;
            }

            return false;
        }

        /// <summary>
        /// Replace removes every occurrence of the suffix, not only the trailing one.
        /// </summary>
        protected virtual bool IsDesignerNode(string nodeName, ref string newName)
        {
            string code = $".Designer.{langExt}";
            if (nodeName.EndsWith(code))
            {
                newName = nodeName.Replace(code, string.Empty);
                return true;
            }

            return false;
        }

        /// <summary>
        /// A file with no directory part gets an empty path, which BuildNode treats as no folder.
        /// </summary>
        protected virtual string GetFilePath(string file)
        {
            string path = Path.GetDirectoryName(file);
            if (path != string.Empty)
            {
                path += "/";
            }

            return path;
        }

        protected virtual int FolderIcon(string folderName)
        {
            return folderName.Equals("Properties") ? PropertiesImage : FolderCloseImage;
        }

        /// <summary>
        /// IndexOfKey matches the Name set on each node, case-insensitively, so folders differing
        /// only by case share one node.
        /// </summary>
        protected virtual TreeNodeCollection GetFolder(TreeNodeCollection nodes, string folderName)
        {
            int index = nodes.IndexOfKey(folderName);
            if (index >= 0)
            {
                return nodes[index].Nodes;
            }

            TreeNode node = nodes.Add(folderName);
            node.Name = folderName;
            node.ImageIndex = FolderIcon(folderName);
            node.SelectedImageIndex = node.ImageIndex;

            // We assign a tag to differentiate between a real "folder" (virtual in the project)
            node.Tag = StringConsts.FolderNode;
            return node.Nodes;
        }

        protected virtual TreeNode FindNode(TreeNodeCollection nodes, string nodeName)
        {
            int index = nodes.IndexOfKey(nodeName);
            return (index >= 0) ? nodes[index] : null;
        }

        /// <summary>
        /// Matches a sibling whose text without extension equals the base name, e.g. "Main.cs" for
        /// "Main", and gives it the form icon. While its tag is still a plain path, it adds a
        /// code-mode child and switches the tag to design mode. A second companion therefore finds
        /// FormNodeData and skips this step.
        /// </summary>
        protected virtual TreeNode FindParentFormNode(TreeNodeCollection nodes, string nodeName)
        {
            for (int index = 0; index < nodes.Count; index++)
            {
                TreeNode node = nodes[index];
                string nodeFileName = Path.GetFileNameWithoutExtension(node.Text);
                if (nodeFileName.Equals(nodeName))
                {
                    node.ImageIndex = FormClassImage;
                    node.SelectedImageIndex = FormClassImage;
                    string fileName = node.Tag as string;
                    if (fileName != null)
                    {
                        if (node.Nodes.Count == 0)
                        {
                            TreeNode resxNode = node.Nodes.Add(nodeName);
                            resxNode.Tag = new FormNodeData(fileName, fileName, FormOpenMode.Code);
                            int imgIndex = GetImageIndex(fileName);
                            resxNode.ImageIndex = imgIndex;
                            resxNode.SelectedImageIndex = imgIndex;
                        }

                        node.Tag = new FormNodeData(fileName, fileName, FormOpenMode.Design);
                    }

                    return node;
                }
            }

            return null;
        }

        /// <summary>
        /// When "Resources.resx" arrives and its designer sibling already exists, a new resources
        /// node is created through the ref parameter and the designer is moved under it; in every
        /// other case nothing changes and false is returned.
        /// </summary>
        protected virtual bool ProcessResourcesNode(TreeNodeCollection nodes, string nodeName, ref TreeNode node)
        {
            bool result = false;
            if (nodeName.Equals("Resources.resx"))
            {
                TreeNode designerNode = FindNode(nodes, $"Resources.Designer.{langExt}");
                if (designerNode != null)
                {
                    designerNode.Remove();
                    node = nodes.Add(nodeName);
                    node.Name = nodeName;
                    node.ImageIndex = ResourcesImage;
                    node.SelectedImageIndex = ResourcesImage;

                    node.Nodes.Add(designerNode);

                    designerNode.ImageIndex = FormResourceImage;
                    designerNode.SelectedImageIndex = FormResourceImage;
                    return true;
                }
            }

            return result;
        }

        /// <summary>
        /// The extension test has no leading dot and excludes any name containing "Designer", so
        /// only the plain code file can take in a matching designer sibling.
        /// </summary>
        protected virtual void ProcessDesignNode(TreeNodeCollection nodes, TreeNode node)
        {
            // Detect if it's code-behind file
            if (node.Name.EndsWith(langExt) && !node.Name.Contains("Designer"))
            {
                string nodeName = Path.GetFileNameWithoutExtension(node.Name);
                TreeNode nodeDesigner = FindNode(nodes, $"{nodeName}.Designer.{langExt}");
                if (nodeDesigner != null)
                {
                    nodeDesigner.Remove();
                    node.Nodes.Add(nodeDesigner);
                }
            }
        }

        /// <summary>
        /// Orders file paths by name without extension, ignoring case, and breaks ties by an
        /// adjusted extension.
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
                // Sorting by name comparison should be made ignoring the file type
                string xname = Path.GetFileNameWithoutExtension(x);
                string yname = Path.GetFileNameWithoutExtension(y);

                // First sort by file name without extension
                int result = string.Compare(xname, yname, StringComparison.OrdinalIgnoreCase);

                if (result == 0)
                {
                    // Then sort by extension
                    string xExt = GetExtension(x);
                    string yExt = GetExtension(y);
                    result = string.Compare(xExt, yExt, StringComparison.OrdinalIgnoreCase);
                }

                return result;
            }

            /// <summary>
            /// The default-language extension maps to empty so the code file sorts first among
            /// same-named files; a designer file reports the whole ".Designer.{ext}" suffix.
            /// </summary>
            private string GetExtension(string file)
            {
                string ext = Path.GetExtension(file);
                string compiledFileExt = $".Designer.{langExt}";
                if (file.EndsWith(compiledFileExt))
                {
                    ext = compiledFileExt;
                }
                else if (ext == $".{langExt}")
                {
                    return string.Empty;
                }

                return ext;
            }
        }

        /// <summary>
        /// Nodes without a tag sort before tagged ones; otherwise nodes are ordered by a
        /// culture-sensitive comparison of their text.
        /// </summary>
        internal class NodeSorter : IComparer
        {
            public int Compare(object x, object y)
            {
                TreeNode nx = x as TreeNode;
                TreeNode ny = y as TreeNode;
                if (nx.Tag != null && ny.Tag == null)
                {
                    return 1;
                }
                else if (nx.Tag == null && ny.Tag != null)
                {
                    return -1;
                }

                return nx.Text.CompareTo(ny.Text);
            }
        }
    }
}
