/*
 * Builds a state machine designer in WPF: a toolbox, a canvas, placed items and arrows between
 * them. Dragging a StateMachineItem from the Toolbox and dropping it on a DesignerCanvas places a
 * clone as a DesignerItem at the drop point. Clicks on items and connections go to the canvas's
 * SelectionService, which sets IsSelected (a blue border or stroke) and raises SelectionChanged
 * with a copy of the selection. Moving an item raises Moved, which makes the connections at its
 * ends redraw. The canvas's ViewerMode blocks dropping, dragging and the Delete command.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using Mimevel.Wpf.DiagramDesigner.StateMachineItems;
using mimevel.interfaces;

namespace Mimevel.Wpf.DiagramDesigner
{
    /// <summary>
    /// SelectionService sets this flag, and each implementation shows it as its highlight.
    /// </summary>
    public interface ISelectable
    {
        bool IsSelected { get; set; }
    }

    /// <summary>
    /// The selected items of a canvas; every change is reported with the whole new selection.
    /// </summary>
    public class SelectionService
    {
        /// <summary>
        /// NewSelection is a copy, so a handler that changes it leaves CurrentSelection unchanged.
        /// </summary>
        public delegate void SelectionChangedHandler(object sender, List<ISelectable> NewSelection);

        public event SelectionChangedHandler SelectionChanged;

        public List<ISelectable> CurrentSelection { get; } = new List<ISelectable>();

        /// <summary>
        /// The private Clear raises nothing, so a call raises one event, whose list holds just this
        /// item.
        /// </summary>
        public void SelectItem(ISelectable item)
        {
            Clear();
            AddToSelection(item);
        }

        public void AddToSelection(ISelectable item)
        {
            item.IsSelected = true;
            CurrentSelection.Add(item);
            Changed();
        }

        /// <summary>
        /// Raises SelectionChanged even when the selection was already empty.
        /// </summary>
        public void ClearSelection()
        {
            Clear();
            Changed();
        }

        /// <summary>
        /// Unflags each item before emptying the list, so no element stays highlighted.
        /// </summary>
        private void Clear()
        {
            CurrentSelection.ForEach(item => item.IsSelected = false);
            CurrentSelection.Clear();
        }

        private void Changed() => SelectionChanged?.Invoke(this, CurrentSelection.ToList());
    }

    /// <summary>
    /// Brush text ("#FFFFA500", "Orange") to brush; text that is no brush gives white.
    /// </summary>
    internal class BrushTextConverter : IValueConverter
    {
        public static readonly BrushTextConverter Instance = new BrushTextConverter();

        /// <summary>
        /// A non-string value becomes "", a null result gives white, and a FormatException from the
        /// parse gives white too.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                return new BrushConverter().ConvertFromInvariantString(value as string ?? "") ?? Brushes.White;
            }
            catch (FormatException)
            {
                return Brushes.White;
            }
        }

        /// <summary>
        /// Returns the value's text; null stays null.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => value?.ToString();

        /// <summary>
        /// A rounded box in the item's colour showing its name, as the toolbox and canvas draw items.
        /// </summary>
        public static DataTemplate ItemTemplate()
        {
            // Each call builds a new template in code, with the background bound to Color through
            // this converter and the text bound to Name.
            var border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.CornerRadiusProperty, new CornerRadius(6));
            border.SetValue(Border.PaddingProperty, new Thickness(8, 4, 8, 4));
            border.SetValue(FrameworkElement.MinWidthProperty, 80.0);
            border.SetBinding(Border.BackgroundProperty, new Binding(nameof(StateMachineItem.Color)) { Converter = Instance });
            var text = new FrameworkElementFactory(typeof(TextBlock));
            text.SetBinding(TextBlock.TextProperty, new Binding(nameof(StateMachineItem.Name)));
            text.SetValue(TextBlock.HorizontalAlignmentProperty, HorizontalAlignment.Center);
            border.AppendChild(text);
            return new DataTemplate { VisualTree = border };
        }
    }

    /// <summary>
    /// Offers the toolbox templates for dragging onto a designer canvas.
    /// </summary>
    public class Toolbox : ItemsControl
    {
        public Toolbox()
        {
            ItemTemplate = BrushTextConverter.ItemTemplate();
        }

        /// <summary>
        /// The data is keyed by the StateMachineItem type, which DesignerCanvas.OnDrop reads back;
        /// DoDragDrop returns only when the drag ends.
        /// </summary>
        protected override void OnPreviewMouseMove(MouseEventArgs e)
        {
            base.OnPreviewMouseMove(e);
            if (e.LeftButton == MouseButtonState.Pressed && (e.OriginalSource as FrameworkElement)?.DataContext is StateMachineItem item)
                DragDrop.DoDragDrop(this, new DataObject(typeof(StateMachineItem), item), DragDropEffects.Copy);
        }
    }

    /// <summary>
    /// A state machine element placed on the canvas; dragging it moves it.
    /// </summary>
    public class DesignerItem : ContentControl, ISelectable
    {
        /// <summary>
        /// The canvas position of the last mouse move while dragging; null while not dragging.
        /// </summary>
        private Point? dragStart;

        /// <summary>
        /// The template's border is bound to this control's BorderBrush and BorderThickness, so
        /// changing IsSelected shows as a blue frame; an item without X or Y is placed at 0.
        /// </summary>
        public DesignerItem(StateMachineItem item)
        {
            Content = item;
            ContentTemplate = BrushTextConverter.ItemTemplate();
            BorderThickness = new Thickness(2);
            BorderBrush = Brushes.Transparent;
            var border = new FrameworkElementFactory(typeof(Border));
            border.SetValue(Border.BorderBrushProperty, new TemplateBindingExtension(BorderBrushProperty));
            border.SetValue(Border.BorderThicknessProperty, new TemplateBindingExtension(BorderThicknessProperty));
            border.AppendChild(new FrameworkElementFactory(typeof(ContentPresenter)));
            Template = new ControlTemplate(typeof(DesignerItem)) { VisualTree = border };
            Canvas.SetLeft(this, item.X ?? 0);
            Canvas.SetTop(this, item.Y ?? 0);
        }

        /// <summary>Raised when the item has been moved.</summary>
        public event EventHandler Moved;

        /// <summary>
        /// Selection is read from the border brush, so setting BorderBrush elsewhere also changes
        /// this.
        /// </summary>
        public bool IsSelected
        {
            get => BorderBrush == Brushes.DodgerBlue;
            set => BorderBrush = value ? Brushes.DodgerBlue : Brushes.Transparent;
        }

        /// <summary>
        /// Null when the item is not directly in a DesignerCanvas; then clicks select nothing and
        /// no drag starts.
        /// </summary>
        private DesignerCanvas OwnerCanvas => Parent as DesignerCanvas;

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // Ctrl-click adds to the selection; a plain click on an unselected item selects only
            // it, while one on a selected item keeps a multiple selection, so it can be dragged.
            if (Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
                OwnerCanvas?.SelectionService.AddToSelection(this);
            else if (!IsSelected)
                OwnerCanvas?.SelectionService.SelectItem(this);
            // Capturing the mouse keeps move events coming when the pointer runs ahead of the
            // item.
            if (OwnerCanvas != null && !OwnerCanvas.ViewerMode)
            {
                dragStart = e.GetPosition(OwnerCanvas);
                CaptureMouse();
            }
            // Marking the press handled keeps it from bubbling on up.
            e.Handled = true;
        }

        /// <summary>
        /// Moves by the distance since the last move and keeps the item at 0 or more: left 100,
        /// last X 50, new X 70 gives 120; left 10 and a move of -30 gives 0. The new place is
        /// stored in the StateMachineItem, and Moved redraws attached connections.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (dragStart == null || OwnerCanvas == null) return;
            var position = e.GetPosition(OwnerCanvas);
            var item = (StateMachineItem)Content;
            item.X = Math.Max(0, System.Windows.Controls.Canvas.GetLeft(this) + position.X - dragStart.Value.X);
            item.Y = Math.Max(0, System.Windows.Controls.Canvas.GetTop(this) + position.Y - dragStart.Value.Y);
            System.Windows.Controls.Canvas.SetLeft(this, item.X.Value);
            System.Windows.Controls.Canvas.SetTop(this, item.Y.Value);
            dragStart = position;
            Moved?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Ends the drag; later moves do nothing until the next press.
        /// </summary>
        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            dragStart = null;
            ReleaseMouseCapture();
        }
    }

    /// <summary>
    /// A transition from Source to Sink (no sink: it ends nowhere yet), drawn as an arrow. Its action
    /// type says how it fires (button, immediate, report, script, timeout); Timeout is in seconds.
    /// </summary>
    public class Connection : Shape, ISelectable, INotifyPropertyChanged
    {
        private string stateMachineActionParameter;
        private int timeout;

        /// <summary>
        /// The arrow redraws whenever one of its ends moves; with no sink only the source is
        /// watched.
        /// </summary>
        public Connection(DesignerItem source, DesignerItem sink)
        {
            Source = source;
            Sink = sink;
            Stroke = Brushes.Black;
            StrokeThickness = 2;
            source.Moved += (s, e) => InvalidateVisual();
            if (sink != null) sink.Moved += (s, e) => InvalidateVisual();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public DesignerItem Source { get; }
        public DesignerItem Sink { get; }
        public string Key { get; set; }
        public string StateMachineActionType { get; set; }
        public object eAgenturObject { get; set; }

        public string StateMachineActionParameter
        {
            get => stateMachineActionParameter;
            set { stateMachineActionParameter = value; Notify(); }
        }

        public int Timeout
        {
            get => timeout;
            set { timeout = value; Notify(); }
        }

        /// <summary>
        /// CallerMemberName fills in the name of the property whose setter calls this.
        /// </summary>
        private void Notify([CallerMemberName] string propertyName = null) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        /// <summary>
        /// Selection is read from the stroke, as DesignerItem reads it from its border.
        /// </summary>
        public bool IsSelected
        {
            get => Stroke == Brushes.DodgerBlue;
            set => Stroke = value ? Brushes.DodgerBlue : Brushes.Black;
        }

        /// <summary>
        /// From the bottom middle of the source to the top middle of the sink, with an arrow head.
        /// </summary>
        protected override Geometry DefiningGeometry
        {
            get
            {
                // With source left 100, width 80, top 50, height 30, start is (140,80); without a
                // sink end is (140,120), back is (0,-1) and side (1,0), so the head runs from
                // (144,112) to the end to (136,112). When start equals end, back stays zero and
                // the head collapses onto the end.
                var start = new Point(System.Windows.Controls.Canvas.GetLeft(Source) + Source.ActualWidth / 2, System.Windows.Controls.Canvas.GetTop(Source) + Source.ActualHeight);
                var end = Sink == null ? start + new Vector(0, 40)
                    : new Point(System.Windows.Controls.Canvas.GetLeft(Sink) + Sink.ActualWidth / 2, System.Windows.Controls.Canvas.GetTop(Sink));
                var back = start - end;
                if (back.Length > 0) back.Normalize();
                var side = new Vector(-back.Y, back.X);
                var geometry = new StreamGeometry();
                using (var context = geometry.Open())
                {
                    context.BeginFigure(start, false, false);
                    context.LineTo(end, true, false);
                    context.BeginFigure(end + back * 8 + side * 4, false, false);
                    context.LineTo(end, true, false);
                    context.LineTo(end + back * 8 - side * 4, true, false);
                }
                return geometry;
            }
        }

        /// <summary>
        /// A click on an arrow always replaces the selection; Ctrl is not checked here.
        /// </summary>
        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            (Parent as DesignerCanvas)?.SelectionService.SelectItem(this);
            e.Handled = true;
        }
    }

    /// <summary>
    /// The drawing area of a process: items dropped from the toolbox are placed here; a click on the
    /// empty area clears the selection, Delete removes the selected elements (not in viewer mode).
    /// </summary>
    public class DesignerCanvas : Canvas
    {
        public SelectionService SelectionService { get; } = new SelectionService();

        public IUIListProvider listProvider { get; set; }

        public bool ViewerMode { get; set; }

        public DesignerCanvas()
        {
            AllowDrop = true;
            // Delete is enabled only outside viewer mode and with something selected.
            CommandBindings.Add(new CommandBinding(ApplicationCommands.Delete, (s, e) => DeleteSelection(), (s, e) => e.CanExecute = !ViewerMode && SelectionService.CurrentSelection.Count > 0));
        }

        public DesignerItem AddItem(StateMachineItem item)
        {
            var designerItem = new DesignerItem(item);
            Children.Add(designerItem);
            return designerItem;
        }

        /// <summary>
        /// Inserting at index 0 draws arrows beneath the items, since later children are drawn on
        /// top.
        /// </summary>
        public Connection AddConnection(DesignerItem source, DesignerItem sink)
        {
            var connection = new Connection(source, sink);
            Children.Insert(0, connection);
            return connection;
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // e.Source is the canvas only when the press hit empty area, not a child.
            if (e.Source == this)
            {
                SelectionService.ClearSelection();
                Focus();
            }
        }

        protected override void OnDrop(DragEventArgs e)
        {
            base.OnDrop(e);
            // Cloning leaves the toolbox template unchanged; the new item is placed at the drop
            // point and becomes the only selection.
            if (ViewerMode || !(e.Data.GetData(typeof(StateMachineItem)) is StateMachineItem template)) return;
            var position = e.GetPosition(this);
            var item = template.Clone();
            item.X = position.X;
            item.Y = position.Y;
            SelectionService.SelectItem(AddItem(item));
            e.Handled = true;
        }

        /// <summary>
        /// The measured size covers all children, so the surrounding scroll viewer can reach them.
        /// </summary>
        protected override Size MeasureOverride(Size constraint)
        {
            // Children are measured without limit so they report their natural size; a child at
            // left 300 with width 80 makes the width 400, with the 20 margin.
            base.MeasureOverride(new Size(double.PositiveInfinity, double.PositiveInfinity));
            var size = new Size();
            foreach (UIElement child in Children)
            {
                size.Width = Math.Max(size.Width, GetLeft(child).OrZero() + child.DesiredSize.Width + 20);
                size.Height = Math.Max(size.Height, GetTop(child).OrZero() + child.DesiredSize.Height + 20);
            }
            return size;
        }

        /// <summary>
        /// Items are collected before ClearSelection empties the selection. Connections touching a
        /// selected item, or selected themselves, are copied to a list before removal, since
        /// Children cannot change while being enumerated.
        /// </summary>
        private void DeleteSelection()
        {
            var items = SelectionService.CurrentSelection.OfType<DesignerItem>().ToList();
            foreach (var connection in Children.OfType<Connection>().Where(c => items.Contains(c.Source) || items.Contains(c.Sink) || c.IsSelected).ToList())
                Children.Remove(connection);
            items.ForEach(Children.Remove);
            SelectionService.ClearSelection();
        }
    }

    internal static class DoubleExtensions
    {
        /// <summary>
        /// Canvas.GetLeft and GetTop return NaN for a child whose place was never set, such as a
        /// connection.
        /// </summary>
        public static double OrZero(this double value) => double.IsNaN(value) ? 0 : value;
    }
}
