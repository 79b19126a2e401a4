/*
 * Fills a WinForms TreeView with the syntax tree of a Roslyn Document, keeping the user's
 * expansion, selection and scroll position across rebuilds. UpdateExplorer hands the document to
 * BuildSyntaxTree, which records the paths of expanded, top and selected nodes, clears the tree,
 * and rebuilds it recursively through BuildNode, using CSUtils or VBUtils to filter and name
 * syntax nodes. It then re-expands and reselects nodes whose paths match what was recorded. Each
 * tree node's Tag holds its syntax node, and a left double-click raises NavigateToNodeRequested
 * with that tag. ExplorerTree must be set before UpdateExplorer has any effect.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;

using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;

namespace Veldevik.Editor.Roslyn;

/// <summary>
/// A specialized explorer control for module, type, event and membership explorations.
/// </summary>
public class CodeExplorer
{
    private TreeView? explorerTreeView;
    /// <summary>
    /// These hold FullPath strings captured by BeforeRefresh and matched by AfterRefresh; an empty
    /// string means there was no such node.
    /// </summary>
    private string selectedNode = string.Empty;
    private string topNode = string.Empty;

    /// <summary>
    /// Initializes a new instance of the <see cref="CodeExplorer"/> class.
    /// </summary>
    public CodeExplorer()
    {
    }

    /// <summary>
    /// Occurs when a user wants to navigate into a node.
    /// </summary>
    public event EventHandler<NavigateToNodeRequestedEventArgs>? NavigateToNodeRequested;

    /// <summary>
    /// Gets or sets a the code explorer as a <see cref="TreeView"/> object.
    /// </summary>
    public TreeView? ExplorerTree
    {
        get
        {
            return explorerTreeView;
        }

        set
        {
            // Unhooking from the previous tree stops it from raising navigation requests through
            // this explorer after being replaced.
            if (explorerTreeView is not null)
            {
                explorerTreeView.NodeMouseDoubleClick
                    -= new TreeNodeMouseClickEventHandler(ExplorerTreeView_NodeMouseDoubleClick);
            }

            explorerTreeView = value;
            if (explorerTreeView is not null)
            {
                explorerTreeView.NodeMouseDoubleClick
                    += new TreeNodeMouseClickEventHandler(ExplorerTreeView_NodeMouseDoubleClick);
            }
        }
    }

    /// <summary>
    /// Update the explorer using the specified document and callback.
    /// </summary>
    /// <param name="document">
    /// <see cref="Microsoft.CodeAnalysis.Document"/> will be returned from
    /// <see cref="Veldevik.Editor.Common.IScriptEdit.Document" /> method .
    /// </param>
    /// <remarks>
    /// This method returns <see cref="Document"/> object as <see langword="object"/>.
    /// because .NET 4.0 does not have <c>dynamic</c> type.
    /// </remarks>
    public void UpdateExplorer(object document)
    {
        // Without an assigned tree the call is ignored.
        if (explorerTreeView is null)
            return;

        BuildSyntaxTree(document, explorerTreeView);
    }

    private void ExplorerTreeView_NodeMouseDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
    {
        if (e.Button != MouseButtons.Left)
            return;

        var node = e.Node;
        if (node is not null && node.Tag is not null)
        {
            NavigateToNodeRequested?.Invoke(this,
                new NavigateToNodeRequestedEventArgs(node.Tag));
        }
    }

    /// <summary>
    /// Recursion enters only expanded nodes, so expanded descendants under a collapsed parent are
    /// not recorded.
    /// </summary>
    private void BeforeRefresh(IList<string> list, TreeNodeCollection nodes)
    {
        foreach (TreeNode node in nodes)
        {
            if (node.IsExpanded)
            {
                list.Add(node.FullPath);
                BeforeRefresh(list, node.Nodes);
            }
        }
    }

    private void BeforeRefresh(IList<string> list)
    {
        // FullPath is built from node texts, which are captions such as "Kind : name"; two
        // siblings with the same kind and name share a path, and restoring picks the first one
        // found.
        topNode = explorerTreeView!.TopNode != null ? explorerTreeView.TopNode.FullPath : string.Empty;
        selectedNode = explorerTreeView.SelectedNode != null ? explorerTreeView.SelectedNode.FullPath : string.Empty;
        list.Clear();
        BeforeRefresh(list, explorerTreeView!.Nodes);
    }

    private void AfterRefresh(IList<string> list, TreeNodeCollection nodes, ref TreeNode? selNode, ref TreeNode? treeNode)
    {
        foreach (TreeNode node in nodes)
        {
            var path = node.FullPath;
            // The first match in depth-first order wins, because later matches are skipped once
            // selNode is set.
            if (selNode is null && path == selectedNode)
                selNode = node;
            if (treeNode is null && path == topNode)
                treeNode = node;
            // A node is re-expanded only if it has children and its path was recorded; IndexOf is
            // a linear search through the list.
            if (node.Nodes.Count > 0 && list.IndexOf(path) >= 0)
            {
                node.Expand();
            }

            AfterRefresh(list, node.Nodes, ref selNode, ref treeNode);
        }
    }

    private void AfterRefresh(IList<string> list)
    {
        TreeNode? topNode = null;
        TreeNode? selNode = null;
        AfterRefresh(list, explorerTreeView!.Nodes, ref selNode, ref topNode);
        if (selNode is not null)
        {
            explorerTreeView.SelectedNode = selNode;
        }

        if (topNode is not null)
        {
            // EnsureVisible scrolls the old top node into view, which approximates the previous
            // scroll position.
            topNode.EnsureVisible();
        }
    }

    private bool IsNodeExist(TreeNodeCollection nodes, string nodeName)
    {
        foreach (TreeNode childNode in nodes)
        {
            // The comparison uses Text, which BuildNode sets to the full caption rather than the
            // bare name.
            if (childNode.Text == nodeName)
            {
                return true;
            }
            else
            if (IsNodeExist(childNode.Nodes, nodeName))
            {
                return true;
            }
        }

        return false;
    }

    private bool IsCSharpNode(SyntaxNode snode)
    {
        // The C# Kind() extension returns None for nodes from other languages, so Visual Basic
        // nodes fall to the VB branch.
        return snode.Kind() != SyntaxKind.None;
    }

    private void BuildNode(
            TreeNodeCollection nodes,
            SyntaxNode snode)
    {
        TreeNode? nd = null;
        int index = -1;

        var isCS = IsCSharpNode(snode);

        // A rejected node gets no tree node, but its children are still visited and attach to the
        // current collection, which flattens the hierarchy there.
        bool isValidNode = isCS ? CSUtils.IsValidNode(snode, out index) : VBUtils.IsValidNode(snode, out index);
        if (isValidNode)
        {
            string name = isCS ? CSUtils.GetNodeName(snode) : VBUtils.GetNodeName(snode);

            // For example, a C# class whose name is Foo gives "ClassDeclaration : Foo"; VB kinds
            // come from casting RawKind.
            string caption = (isCS ? snode.Kind().ToString() : ((Microsoft.CodeAnalysis.VisualBasic.SyntaxKind)snode.RawKind).ToString()) + " : " + name;

            // Add sets the text to the name, and the next line overwrites it with the caption.
            nd = nodes.Add(name);
            nd.Text = caption;
            nd.ImageIndex = index;
            nd.SelectedImageIndex = index;
            nd.Tag = snode;
        }

        foreach (SyntaxNode node in snode.ChildNodes())
        {
            BuildNode(nd is not null ? nd.Nodes : nodes, node);
        }
    }

    private void BuildSyntaxTree(object document, TreeView treeView)
    {
        IList<string> list = new List<string>();
        // The finally block makes AfterRefresh and EndUpdate run even on an early return or an
        // exception, so painting is never left suspended.
        treeView.BeginUpdate();
        BeforeRefresh(list);
        try
        {
            // The tree is cleared before the type check, so input that is not a Document leaves
            // the tree empty.
            treeView.Nodes.Clear();
            if (document is Document doc)
            {
                if (!GetModel(doc, out var model, out var tree))
                    return;

                BuildNode(treeView.Nodes, tree!.GetRoot());
            }
        }
        finally
        {
            AfterRefresh(list);
            treeView.EndUpdate();
        }
    }

    private bool GetModel(
                Microsoft.CodeAnalysis.Document document,
                out SemanticModel? model,
                out SyntaxTree? tree)
    {
        bool result = false;
        model = null;
        tree = null;
        if (document is not null)
        {
            // .Result blocks the calling thread until Roslyn finishes building the model and tree.
            model = document.GetSemanticModelAsync().Result;
            tree = document.GetSyntaxTreeAsync().Result;
            result = model is not null && tree is not null;
        }

        if (!result)
            System.Diagnostics.Trace.TraceError("Failed try to get semantic model and syntax tree");
        return result;
    }
}
