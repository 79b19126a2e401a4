using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Veldevik.Syntax;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.Text;

namespace Veldevik.Editor.Roslyn
{
    /// <summary>
    /// Provides helper methods for code utilities like handling syntax nodes, classes, methods, and drawing in comboboxes.
    /// </summary>
    public class CodeUtils
    {
        /// <summary>
        /// Icon width in pixels, scaled once for the display when the type loads, so a later change
        /// in display scaling is not picked up.
        /// </summary>
        private static readonly int ImageSize = Veldevik.Common.DisplayScaling.AutoScale(16);

        /// <summary>
        /// Fills a combo box with classes from the specified document.
        /// </summary>
        /// <param name="comboBox">The combo box to fill.</param>
        /// <param name="document">The document containing the classes.</param>
        /// <param name="position">The position to use as a reference for selecting classes.</param>
        public static void FillClasses(ComboBox comboBox, object document, Point position)
        {
            // BeginUpdate/EndUpdate stop the list repainting once per added item. The finally
            // block always balances them, even when a parse or lookup throws.
            comboBox.BeginUpdate();
            try
            {
                comboBox.Items.Clear();
                if (document is Document doc)
                {
                    var list = new List<SyntaxNode>();
                    // When no model or tree can be had, the list stays empty, but UpdateClasses
                    // still runs so the box is greyed out.
                    if (GetModel(doc, out _, out var tree))
                    {
                        SyntaxNode? root = tree.GetRoot();
                        // A Visual Basic node reports SyntaxKind.None through the C# Kind()
                        // extension, so this one root test picks the language for the whole
                        // document.
                        var isCSarp = IsCSharpNode(root);
                        if (isCSarp)
                        {
                            CSUtils.GetNodeList(list, root, [
                            SyntaxKind.ClassDeclaration,
                            SyntaxKind.StructDeclaration,
                            SyntaxKind.InterfaceDeclaration]);
                        }
                        else
                        {
                            VBUtils.GetNodeList(list, root, [
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.ClassBlock,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.StructureBlock,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.InterfaceBlock]);
                        }

                        // Sorting by display text makes the list order independent of source
                        // order. Nodes whose text is the same keep their relative order, because
                        // OrderBy is stable.
                        var orderedList = list.OrderBy(x => isCSarp ? CSUtils.GetFormattedText(x) : VBUtils.GetFormattedText(x));
                        foreach (var node in orderedList)
                            comboBox.Items.Add(node);
                    }

                    // Runs after the items are added, because selection is found by IndexOf on the
                    // very node instances that were just added.
                    UpdateClasses(comboBox, doc, position);
                }
            }
            finally
            {
                comboBox.EndUpdate();
            }
        }

        /// <summary>
        /// Fills a combo box with methods from the specified document.
        /// </summary>
        /// <param name="comboBox">The combo box to fill.</param>
        /// <param name="document">The document containing the methods.</param>
        /// <param name="position">The position to use as a reference for selecting methods.</param>
        /// <param name="classCombo">The combo box for selecting classes.</param>
        public static void FillMethods(ComboBox comboBox, object document, Point position, ComboBox? classCombo)
        {
            comboBox.BeginUpdate();
            try
            {
                comboBox.Items.Clear();
                if (document is Document doc)
                {
                    var list = new List<SyntaxNode>();
                    if (GetModel(doc, out _, out var tree))
                    {
                        SyntaxNode? root = tree.GetRoot();
                        var isCSarp = IsCSharpNode(root);
                        // Takes the nearest enclosing class or struct of the caret. In C# an
                        // interface is not matched here, so a caret inside an interface falls back
                        // to the class box selection.
                        SyntaxNode? node = isCSarp ? CSUtils.GetClassNode(GetNode(doc, position)) : VBUtils.GetClassNode(GetNode(doc, position));
                        // The fallback applies only when the caret is outside any type, for
                        // example at file level. A null classCombo then leaves node null and the
                        // list empty.
                        if (node is null && classCombo is not null)
                            node = classCombo.SelectedItem as SyntaxNode;

                        if (isCSarp)
                        {
                            // Searches the whole subtree of the type, so members of nested types
                            // are listed together with those of the outer type.
                            CSUtils.GetNodeList(list, node, [
                            SyntaxKind.MethodDeclaration,
                            SyntaxKind.PropertyDeclaration,
                            SyntaxKind.ConstructorDeclaration,
                            SyntaxKind.EnumDeclaration,
                            SyntaxKind.EventFieldDeclaration,
                            SyntaxKind.EventDeclaration,
                            SyntaxKind.FieldDeclaration,
                            SyntaxKind.DestructorDeclaration]);
                        }
                        else
                        {
                            VBUtils.GetNodeList(list, node, [
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.SubBlock,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.FunctionBlock,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.ConstructorBlock,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.FieldDeclaration,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.PropertyBlock,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.EventStatement,
                            Microsoft.CodeAnalysis.VisualBasic.SyntaxKind.EnumBlock]);
                        }
                        // Same stable sort by display text as for types, so overloads are grouped
                        // by their parameter text.
                        var orderedList = list.OrderBy(x => isCSarp ? CSUtils.GetFormattedText(x) : VBUtils.GetFormattedText(x));

                        foreach (var methodNode in orderedList)
                            comboBox.Items.Add(methodNode);
                    }

                    // Selection runs after filling, for the same IndexOf reason as in FillClasses.
                    UpdateMethods(comboBox, doc, position);
                }
            }
            finally
            {
                comboBox.EndUpdate();
            }
        }

        /// <summary>
        /// Navigates and updates a combo box with classes from the specified document.
        /// </summary>
        /// <param name="comboBox">The combo box to update.</param>
        /// <param name="document">The document containing the classes.</param>
        /// <param name="position">The position to use as a reference for selecting classes.</param>
        public static void NavigateClasses(ComboBox comboBox, object document, Point position)
        {
            if (document is not Document doc)
                return;

            comboBox.BeginUpdate();
            try
            {
                // Only reselects against the items already in the box. The list is not rebuilt, so
                // it can be stale after edits until FillClasses runs again.
                UpdateClasses(comboBox, doc, position);
            }
            finally
            {
                comboBox.EndUpdate();
            }
        }

        /// <summary>
        /// Navigates and updates a combo box with methods from the specified document.
        /// </summary>
        /// <param name="comboBox">The combo box to update.</param>
        /// <param name="document">The document containing the methods.</param>
        /// <param name="position">The position to use as a reference for selecting methods.</param>
        /// <param name="classComboBox">The combo box for selecting classes.</param>
        public static void NavigateMethods(ComboBox comboBox, object document, Point position, ComboBox classComboBox)
        {
            if (document is not Document doc)
                return;

            comboBox.BeginUpdate();
            try
            {
                // Rebuilds the whole list, unlike NavigateClasses, because the member set depends
                // on which type the caret is in. The nested BeginUpdate calls are counted, so
                // repainting resumes only after the outer EndUpdate.
                FillMethods(comboBox, doc, position, classComboBox);
            }
            finally
            {
                comboBox.EndUpdate();
            }
        }

        /// <summary>
        /// Draws an item in a combo box with an optional image.
        /// </summary>
        /// <param name="comboBox">The combo box containing the item.</param>
        /// <param name="e">The event arguments for drawing the item.</param>
        /// <param name="images">The image list containing icons.</param>
        public static void DrawItem(ComboBox comboBox, DrawItemEventArgs e, ImageList images)
        {
            // DrawItem can be raised with index -1, for example for the edit portion of an empty
            // box, and then nothing is drawn.
            if (e.Index < 0 || e.Index >= comboBox.Items.Count)
                return;
            e.DrawBackground();
            bool isInactive = (e.State & DrawItemState.Disabled) != 0;
            bool isFocused = (e.State & DrawItemState.Focus) != 0
                && (e.State & DrawItemState.NoFocusRect) == 0;
            bool isSelected = (e.State & DrawItemState.Selected) != 0;
            if (isFocused)
                e.DrawFocusRectangle();
            object item = comboBox.Items[e.Index];
            var text = string.Empty;
            var node = item as SyntaxNode;
            if (node is not null)
            {
                var iscsarp = IsCSharpNode(node);
                text = iscsarp ? CSUtils.GetFormattedText(node) : VBUtils.GetFormattedText(node);
                // The icon takes the first ImageSize pixels, or the whole width if the item is
                // narrower; the text starts one pixel to its right. For example, a 16 pixel icon
                // in a 200 pixel item leaves 183 pixels for text.
                var imgBounds = new Rectangle(e.Bounds.Left, e.Bounds.Top, Math.Min(e.Bounds.Width, ImageSize), e.Bounds.Height);
                var textBounds = new Rectangle(imgBounds.Right + 1, e.Bounds.Top, e.Bounds.Width - imgBounds.Right - 1, e.Bounds.Height);
                if (e.State == DrawItemState.HotLight)
                    e.Graphics.FillRectangle(SystemBrushes.Highlight, e.Bounds);

                // IsValidNode yields -1 for unmapped kinds, and an index past the image list is
                // skipped, so a short image list drops icons instead of throwing.
                int index = 0;
                if (iscsarp)
                    CSUtils.IsValidNode(node, out index);
                else
                    VBUtils.IsValidNode(node, out index);
                if (index >= 0 && index < images.Images.Count)
                    e.Graphics.DrawImage(images.Images[index], imgBounds);

                // Priority is disabled grey first, then selected highlight, then the box's own
                // ForeColor, which UpdateClasses/UpdateMethods set to grey when the caret matched
                // no entry.
                Brush textBrush = new SolidBrush(comboBox.ForeColor);
                if (isInactive)
                    textBrush = Brushes.Gray;
                else if (isSelected)
                    textBrush = SystemBrushes.HighlightText;

                e.Graphics.DrawString(text, comboBox.Font, textBrush, textBounds);
            }
        }

        /// <summary>
        /// Gets the selected position in the document based on the combo box selection.
        /// </summary>
        /// <param name="comboBox">The combo box containing the selected item.</param>
        /// <param name="document">The document containing the position.</param>
        /// <returns>The selected position in the document.</returns>
        public static Point GetSelectedPosition(ComboBox comboBox, object document)
        {
            if (comboBox.SelectedItem is SyntaxNode node)
            {
                var result = Point.Empty;
                // SpanStart excludes leading trivia, so navigation lands on the declaration itself
                // and not on the comments or attributes before it.
                if (GetPositionFromPos(document as Document, node.SpanStart, out result))
                    return result;
            }

            return Point.Empty;
        }

        /// <summary>
        /// Gets the position in the document for a given node.
        /// </summary>
        /// <param name="node">The node to get the position of.</param>
        /// <param name="document">The document containing the node.</param>
        /// <param name="point">The position of the node.</param>
        /// <returns>True if the position is found; otherwise, false.</returns>
        public static bool GetPosition(object node, object document, out Point point)
        {
            point = Point.Empty;
            // Returns false, with Point.Empty, when the node is not a SyntaxNode or the document
            // text is not already loaded.
            if (node is SyntaxNode && GetPositionFromPos(document as Document, (node as SyntaxNode)!.SpanStart, out point))
                return true;

            return false;
        }

        /// <summary>
        /// Formats the text of a syntax node.
        /// </summary>
        /// <param name="item">The item to format, typically a SyntaxNode.</param>
        /// <returns>Formatted text representing the syntax node.</returns>
        public static string? FormatText(object item)
        {
            if (item is SyntaxNode node)
            {
                var iscsarp = IsCSharpNode(node);
                if (!iscsarp)
                    return VBUtils.GetFormattedText(node);
                else
                    return CSUtils.GetFormattedText(node);
            }

            return null;
        }

        /// <summary>
        /// Selects an item in the combo box and gets its position in the document.
        /// </summary>
        /// <param name="comboBox">The combo box containing the item.</param>
        /// <param name="document">The document containing the item.</param>
        /// <param name="position">The position of the selected item.</param>
        /// <returns>True if the item is selected; otherwise, false.</returns>
        public static bool SelectItem(ComboBox comboBox, object document, out Point position)
        {
            // Fails when the document is not a Document, nothing is selected, or the text is not
            // available synchronously.
            position = Point.Empty;
            if (document is Document doc)
            {
                object node = comboBox.SelectedItem;
                if (node != null && node is SyntaxNode node1)
                    return GetPositionFromPos(doc, node1.SpanStart, out position);
            }

            return false;
        }

        private static bool IsCSharpNode(SyntaxNode? node)
        {
            // A null node also counts as C#, because null?.Kind() is null, which differs from
            // None.
            return node?.Kind() != SyntaxKind.None;
        }

        private static void UpdateClasses(ComboBox comboBox, Document document, Point position)
        {
            int index = -1;
            var node = GetNode(document, position);
            // Walks up from the caret node until one of its ancestors is an item in the box. This
            // works because the items are nodes from the same tree instance that GetNode walks.
            while (node is not null)
            {
                index = comboBox.Items.IndexOf(node);
                if (index >= 0)
                    break;
                node = node.Parent;
            }

            if (index >= 0)
            {
                comboBox.SelectedIndex = index;
                comboBox.ForeColor = SystemColors.WindowText;
            }
            else
            {
                // When nothing encloses the caret, the first entry is shown in grey to mark that
                // the selection is not where the caret is.
                if (comboBox.Items.Count > 0)
                    comboBox.SelectedIndex = 0;
                comboBox.ForeColor = Color.Gray;
            }
        }

        private static void UpdateMethods(ComboBox control, Document document, Point position)
        {
            if (document is not null)
            {
                int index = -1;
                var node = GetNode(document, position);
                while (node is not null)
                {
                    index = control.Items.IndexOf(node);
                    if (index >= 0)
                        break;
                    node = node.Parent;
                }

                if (index >= 0)
                {
                    control.SelectedIndex = index;
                    control.ForeColor = SystemColors.WindowText;
                }
                else
                {
                    if (control.Items.Count > 0)
                        control.SelectedIndex = 0;
                    control.ForeColor = Color.Gray;
                }
            }
        }

        private static bool GetModel(Document? document, out SemanticModel? model, out SyntaxTree? tree)
        {
            bool ready = false;
            model = null;
            tree = null;

            if (document != null)
            {
                // Blocks the calling UI thread on the async Roslyn calls until the model and tree
                // are ready. Only the tree is used by the callers here, but both must be non-null
                // for success.
                model = document.GetSemanticModelAsync().Result;
                tree = document.GetSyntaxTreeAsync().Result;
                ready = model != null && tree != null;
            }

            if (!ready)
                System.Diagnostics.Trace.TraceError("Failed try to get semantic model and syntax tree");

            return ready;
        }

        /// <summary>
        /// Gets the syntax node at a given position in the document.
        /// </summary>
        /// <param name="document">The document containing the node.</param>
        /// <param name="position">The position to get the node at.</param>
        /// <returns>The syntax node at the given position, or null if the position is invalid.</returns>
        private static SyntaxNode? GetNode(Document document, Point position)
        {
            if (!GetModel(document, out _, out var tree))
                return null;

            SyntaxNode? root = tree.GetRoot();
            int pos = GetPosFromPosition(document, position);
            // The end of the span is allowed, so a caret just after the last character still finds
            // a node.
            if (pos < 0 || pos > root.Span.End)
                return null;

            // A zero-width span at the caret makes FindNode return the innermost node that
            // contains that position.
            var surroundingSpan = new TextSpan(pos, 0);
            var node = root.FindNode(surroundingSpan);

            return node;
        }

        private static SourceText? GetDocumentText(Document? document)
        {
            SourceText? text;
            // TryGetText fails unless the text is already loaded, so positions can be unavailable
            // even for a valid document.
            if (document is null || !document.TryGetText(out text))
                return null;

            return text;
        }

        private static int GetPosFromPosition(Document document, Point position)
        {
            SourceText? text = GetDocumentText(document);
            // The Point is read as X = column and Y = zero-based line. Only the line is
            // range-checked here, and LinePosition rejects a negative column.
            if (text is not null && position.Y >= 0 && position.Y < text.Lines.Count)
            {
                // A column past the end of its line is not clamped here. The range check below
                // only keeps the result within the document.
                int pos = text.Lines.GetPosition(new LinePosition(position.Y, position.X));
                if (pos >= 0 && pos <= text.Length)
                    return pos;
            }

            return -1;
        }

        private static bool GetPositionFromPos(Document? document, int pos, out Point point)
        {
            point = Point.Empty;
            SourceText? text = GetDocumentText(document);
            if (text == null)
                return false;
            // Converts back with the same X = column, Y = line layout that GetPosFromPosition
            // reads.
            var pos1 = text.Lines.GetLinePosition(pos);
            point = new Point(pos1.Character, pos1.Line);
            return true;
        }

        /// <summary>
        /// Recursively retrieves all syntax nodes of specified types from a root node.
        /// </summary>
        /// <param name="list">The list to populate with matching syntax nodes.</param>
        /// <param name="root">The root node to search from.</param>
        /// <param name="types">The array of syntax kinds to match.</param>
        private static void GetNodeList(IList<SyntaxNode> list, SyntaxNode? root, SyntaxKind[] types)
        {
            if (root is not null)
            {
                foreach (var type in types)
                {
                    // Adds a node at most once even when its kind appears twice in the list. The
                    // recursion still goes into matched nodes, so nested matches are added too.
                    if (root.IsKind(type))
                    {
                        list.Add(root);
                        break;
                    }
                }

                foreach (var child in root.ChildNodes())
                    GetNodeList(list, child, types);
            }
        }
    }
}
