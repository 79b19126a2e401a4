/*
 * Shows a process in the WPF state machine designer, wrapped in a WinForms control, and reports
 * its selection in WinForms terms. LoadProcessDiagram creates the designer if needed, clears its
 * canvas and places each state before adding connections, because connection ends are looked up by
 * key among the placed states. Each selection change on the canvas is mapped by Info to a list of
 * SelectedElementInfo and raised through SelectedItemChanged. ViewerMode is kept in a field, so it
 * can be set before the designer exists.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using mimevel.interfaces;
using Mimevel.Wpf.Controls.DiagramDesigner;
using Mimevel.Wpf.DiagramDesigner;
using Mimevel.Wpf.DiagramDesigner.StateMachineItems;

namespace Mimevel.WinForms.DiagramDesigner
{
    /// <summary>
    /// The process designer for Windows Forms: it hosts the WPF designer control and reports the
    /// selected states and connections with the program objects they belong to. The WPF control
    /// is created on first use, so that merely creating this control needs no WPF.
    /// </summary>
    public class ixbeRencessDesignerWinFormsUserControl : UserControl
    {
        /// <summary>
        /// One selected element: the key of its state or connection, whether it is a connection,
        /// and the program object attached to it.
        /// </summary>
        public class SelectedElementInfo
        {
            public string Key;
            public bool IsConnection;
            public object eaObject;
        }

        /// <summary>
        /// Gets the whole new selection; an empty list means nothing is selected.
        /// </summary>
        public delegate void SelectedItemChangedHandler(IList<SelectedElementInfo> newSelectionKeys);

        public event SelectedItemChangedHandler SelectedItemChanged;

        /// <summary>
        /// Both stay null until CreateDesigner runs; the Designer property casts designer, so it
        /// may only be used after that.
        /// </summary>
        private Control host;
        private object designer;
        private bool viewerMode;

        /// <summary>
        /// Before the designer exists the value is only stored; CreateDesigner applies it later.
        /// </summary>
        public bool ViewerMode
        {
            get => viewerMode;
            set
            {
                viewerMode = value;
                if (designer != null)
                    ApplyViewerMode();
            }
        }

        private StateMachineDesignerControl Designer => (StateMachineDesignerControl)designer;

        /// <summary>
        /// The selection handler is subscribed before ApplyViewerMode, and ApplyViewerMode runs
        /// last, so a ViewerMode set before creation still takes effect.
        /// </summary>
        private void CreateDesigner()
        {
            var control = new StateMachineDesignerControl();
            designer = control;
            host = new MyElementHost { Dock = DockStyle.Fill, Child = control };
            Controls.Add(host);
            // Every selected element goes through Info into a new list, in selection order.
            control.MyDesigner.SelectionService.SelectionChanged += (sender, selection) => SelectedItemChanged?.Invoke(selection.Select(Info).ToList());
            ApplyViewerMode();
        }

        /// <summary>
        /// Sets the mode on both the control and its canvas; the canvas mode blocks dropping,
        /// dragging and deleting, and the toolbar is hidden while viewing.
        /// </summary>
        private void ApplyViewerMode()
        {
            Designer.ViewerMode = viewerMode;
            Designer.ToolbarVisible = !viewerMode;
            Designer.MyDesigner.ViewerMode = viewerMode;
        }

        /// <summary>
        /// Anything that is not a Connection is taken to be a DesignerItem holding a
        /// StateMachineItem; other content makes the casts throw.
        /// </summary>
        private static SelectedElementInfo Info(ISelectable element)
        {
            if (element is Connection connection)
                return new SelectedElementInfo { Key = connection.Key, IsConnection = true, eaObject = connection.eAgenturObject };
            var item = (StateMachineItem)((DesignerItem)element).Content;
            return new SelectedElementInfo { Key = item.Key, IsConnection = false, eaObject = item.eAgenturObject };
        }

        /// <summary>
        /// Shows the process: each state at the place its DesignerHints give, and each connection
        /// as an arrow to its target state; a connection without target ends in the terminator that
        /// its hints name ("...@Terminator1@x#y").
        /// </summary>
        public void LoadProcessDiagram(Process process, IUIListProvider listProvider)
        {
            if (designer == null)
                CreateDesigner();
            var canvas = Designer.MyDesigner;
            canvas.Children.Clear();
            canvas.listProvider = listProvider;
            var items = new Dictionary<string, DesignerItem>();
            foreach (var state in process.ProcessStates)
            {
                // For hints "v1;120;80", Skip(1) leaves ["120","80"], giving (120,80); null hints
                // give a null array and so (0,0).
                var position = HintPosition(state.DesignerHints?.Split(';').Skip(1).ToArray());
                StateMachineItem item = state.IsStartNode ? new StateMachineItemStart(position.X, position.Y) : new StateMachineItemState(state.Text, position.X, position.Y);
                item.Key = state.Key;
                item.eAgenturObject = state.eAgenturObject;
                // A state without a key is still drawn but cannot be a connection end; with a
                // duplicate key the later state replaces the earlier in the map.
                if (state.Key != null)
                    items[state.Key] = canvas.AddItem(item);
            }
            foreach (var connection in process.Connections)
            {
                // The source is the placed state whose key equals the connection's own Key; a
                // connection with no such state is skipped.
                if (connection.Key == null || !items.TryGetValue(connection.Key, out var source))
                    continue;
                // Terminator can return null, and then the arrow ends 40 units below its source.
                var sink = connection.TargetStateID != null && items.TryGetValue(connection.TargetStateID, out var target) ? target : Terminator(canvas, items, connection.DesignerHints);
                var arrow = canvas.AddConnection(source, sink);
                arrow.Key = connection.Key;
                arrow.StateMachineActionType = connection.Type;
                arrow.StateMachineActionParameter = connection.Parameter;
                arrow.eAgenturObject = connection.eAgenturObject;
            }
        }

        /// <summary>
        /// For hints "a@Terminator1@300#200" the parts are ["a","Terminator1","300#200"], giving a
        /// terminator at (300,200); fewer than three parts give null. A second connection naming
        /// the same terminator gets the item already in the map, as does a name equal to a state
        /// key.
        /// </summary>
        private static DesignerItem Terminator(DesignerCanvas canvas, Dictionary<string, DesignerItem> items, string hints)
        {
            var parts = (hints ?? "").Split('@');
            if (parts.Length < 3)
                return null;
            if (!items.TryGetValue(parts[1], out var terminator))
            {
                var position = HintPosition(parts[2].Split('#'));
                items[parts[1]] = terminator = canvas.AddItem(new StateMachineItemTerminate(position.X, position.Y) { Key = parts[1] });
            }
            return terminator;
        }

        private static System.Windows.Point HintPosition(string[] coordinates)
        {
            // A missing or unparsable coordinate gives 0; the invariant culture makes "12.5" parse
            // whatever the user's locale.
            double Coordinate(int index) => coordinates != null && coordinates.Length > index && double.TryParse(coordinates[index], NumberStyles.Float, CultureInfo.InvariantCulture, out var value) ? value : 0;
            return new System.Windows.Point(Coordinate(0), Coordinate(1));
        }
    }
}
