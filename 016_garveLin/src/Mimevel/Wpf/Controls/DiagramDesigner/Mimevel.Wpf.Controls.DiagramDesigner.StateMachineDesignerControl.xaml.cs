/*
 * Code-behind for a WPF control that joins a designer canvas (MyDesigner), a toolbox of four
 * state-machine item templates and a property designer that follows the canvas selection.
 * Selection changes, and routed events raised by the designer, all pass through
 * SelectionService_SelectionChanged, which hands the property designer nothing, one item or the
 * whole list. Zoom, raster and hit-test sliders are changed by buttons, the mouse wheel and
 * Ctrl+wheel. DrawToMetafile renders the canvas at double resolution and wraps the pixels in an
 * EMF+ metafile.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Mimevel.Wpf.DiagramDesigner;
using Mimevel.Wpf.DiagramDesigner.StateMachineItems;
using System.Windows.Threading;
using System.Collections.ObjectModel;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using mimevel.common;

namespace Mimevel.Wpf.Controls.DiagramDesigner
{
    public partial class StateMachineDesignerControl : UserControl
    {  
        /// <summary>
        /// Public list bound as the toolbox ItemsSource; items appear in the order they are added.
        /// </summary>
        public ObservableCollection<StateMachineItem> toolBoxItems = new ObservableCollection<StateMachineItem>();

        public StateMachineDesignerControl()
        {
            InitializeComponent();

            toolBoxItems.Add(new StateMachineItemStart(null, null));
            toolBoxItems.Add(new StateMachineItemState("<<Neuer Status>>", null, null));
            toolBoxItems.Add(new StateMachineItemGlobalCondition("Allgemeine Bedingung", null, null));
            toolBoxItems.Add(new StateMachineItemTerminate(null, null));
            ToolBoxList.ItemsSource = toolBoxItems;
           
            // Without this subscription the property designer and location info would not follow
            // the canvas selection.
            this.MyDesigner.SelectionService.SelectionChanged += new SelectionService.SelectionChangedHandler(SelectionService_SelectionChanged);            
        }

        void SelectionService_SelectionChanged(object sender, List<ISelectable> NewSelection)
        {
            // The list provider is copied again on each change, so the property designer always
            // uses the one the canvas holds at that moment.
            this.stateMachineItemPropertyDesigner.listProvider = this.MyDesigner.listProvider;
      
            // Three cases: an empty selection clears both panels; one item goes to the property
            // designer, and location info binds to it only if it is a DesignerItem, else null;
            // several items pass the whole list and clear location info.
            if (NewSelection.Count == 0)
            {
                stateMachineItemPropertyDesigner.Instance = null;
                locationInfo.DataContext = null;
            }
            else
          
            if (NewSelection.Count == 1)
            {                                             
                 stateMachineItemPropertyDesigner.Instance = NewSelection[0];                
                 locationInfo.DataContext = NewSelection[0] as DesignerItem;
            }

            else
            {                
                stateMachineItemPropertyDesigner.Instance = NewSelection;
                locationInfo.DataContext = null;
            }            
        }        

        /// <summary>
        /// Collapsed, not Hidden, so a hidden toolbar also takes no layout space; the getter is
        /// true only for Visible.
        /// </summary>
        public bool ToolbarVisible
        {
            get
            {
                return (this.toolbar.Visibility == Visibility.Visible);
            }
            set
            {
                this.toolbar.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// The selection is pushed to the property designer again before focus moves, so the
        /// focused property belongs to the current selection.
        /// </summary>
        private void MyDesigner_ActivatePropertyEditor(object sender, RoutedEventArgs e)
        {
            this.SelectionService_SelectionChanged(this, MyDesigner.SelectionService.CurrentSelection);
            stateMachineItemPropertyDesigner.SetFocusToProperty(1);
        }

        private void MyDesigner_YieldFocusAwayFromProperties(object sender, RoutedEventArgs e)
        {
            this.MyDesigner.Focus();
        }

        private void MyDesigner_RefreshProperties(object sender, RoutedEventArgs e)
        {           
            this.SelectionService_SelectionChanged(this, MyDesigner.SelectionService.CurrentSelection);
        }

        /// <summary>
        /// The getter reports true whenever column 1 has zero width; the setter acts only on true,
        /// and setting false leaves the layout as it is.
        /// </summary>
        public bool ViewerMode
        {
            get 
            {
                if (mainGrid.ColumnDefinitions[1].Width.Value == 0)
                    return true;
                else
                    return false;
            }
            set
            {
                if (value == true)
                {
                    // MinWidth is cleared first so it cannot keep the column wider than the zero
                    // width set next.
                    mainGrid.ColumnDefinitions[1].MinWidth = 0;
                    mainGrid.ColumnDefinitions[1].Width = new GridLength(0);
                    stateMachineItemPropertyDesigner.Visibility = Visibility.Collapsed;
                    splitterStateMachineItemPropertyDesigner.Visibility = Visibility.Collapsed;
                    splitterStateMachineItemPropertyDesigner.IsEnabled = false;  
                }
            }
        }

        private void Zoom_Plus_Click(object sender, RoutedEventArgs e)
        {
            // Ten percent steps: 1.0 becomes 1.1, then 1.21; the minus button divides, so plus
            // then minus returns to the start value, and the slider keeps the result within its
            // own range.
            zoomSlider.Value *= 1.1;
        }

        private void Zoom_Minus_Click(object sender, RoutedEventArgs e)
        {
            zoomSlider.Value /= 1.1;
        }

        private void Zoom_100_Click(object sender, RoutedEventArgs e)
        {
            zoomSlider.Value = 1;
        }

        /// <summary>
        /// Snaps up to the next multiple of 5: 15 becomes 20, 12 becomes 15.
        /// </summary>
        private void Raster_Plus_Click(object sender, RoutedEventArgs e)
        {
            if (this.rasterSlider.Value % 5 == 0)
            {
                rasterSlider.Value += 5;
            }
            else
            {
                rasterSlider.Value += 5 - this.rasterSlider.Value % 5;
            }
        }

        /// <summary>
        /// A multiple of 5 above 5 drops by 5 (20 to 15); any other value drops to the multiple
        /// below (12 to 10, 3 to 0), and exactly 5 stays 5 because 5 % 5 is 0.
        /// </summary>
        private void Raster_Minus_Click(object sender, RoutedEventArgs e)
        {
            if ((this.rasterSlider.Value % 5 == 0) && this.rasterSlider.Value > 5)
            {
                rasterSlider.Value -= 5;
            }
            else
            {
                rasterSlider.Value -= this.rasterSlider.Value % 5;
            }
        }

        /// <summary>
        /// Same snapping as the raster buttons in steps of 10: 30 becomes 40, 23 becomes 30.
        /// </summary>
        private void HitTestRange_Plus_Click(object sender, RoutedEventArgs e)
        {
            if (this.hitTestRangeSlider.Value % 10 == 0)
            {
                hitTestRangeSlider.Value += 10;
            }
            else
            {
                hitTestRangeSlider.Value += 10 - this.hitTestRangeSlider.Value % 10;
            }
        }

        /// <summary>
        /// 40 becomes 30, 23 becomes 20, and 10 stays 10.
        /// </summary>
        private void HitTestRange_Minus_Click(object sender, RoutedEventArgs e)
        {
            if ((this.hitTestRangeSlider.Value % 10 == 0) && this.hitTestRangeSlider.Value > 10)
            {
                hitTestRangeSlider.Value -= 10;
            }
            else
            {
                hitTestRangeSlider.Value -= this.hitTestRangeSlider.Value % 10;
            }
        }

        /// <summary>
        /// Picks the slider by a substring of its name, checking zoom, raster and hitTestRange in
        /// that order; a positive Delta steps up, and zero or negative steps down.
        /// </summary>
        private void Slider_MouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (sender is Slider)
            {
                if ((sender as Slider).Name.Contains("zoom"))
                {
                    if (e.Delta > 0)
                    {
                        Zoom_Plus_Click(null, new RoutedEventArgs());
                    }
                    else
                    {
                        Zoom_Minus_Click(null, new RoutedEventArgs());
                    }
                }
                else if ((sender as Slider).Name.Contains("raster"))
                {
                    if (e.Delta > 0)
                    {
                        Raster_Plus_Click(null, new RoutedEventArgs());
                    }
                    else
                    {
                        Raster_Minus_Click(null, new RoutedEventArgs());
                    }
                }
                else if ((sender as Slider).Name.Contains("hitTestRange"))
                {
                    if (e.Delta > 0)
                    {
                        HitTestRange_Plus_Click(null, new RoutedEventArgs());
                    }
                    else
                    {
                        HitTestRange_Minus_Click(null, new RoutedEventArgs());
                    }
                }
            }
        }

        /// <summary>
        /// Ctrl+wheel anywhere over the control changes zoom additively by 0.1 per notch, unlike
        /// the 10 percent steps of the buttons; the base handler runs first.
        /// </summary>
        protected override void OnPreviewMouseWheel(MouseWheelEventArgs args)
        {
            base.OnPreviewMouseWheel(args);
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
                zoomSlider.Value = zoomSlider.Value + ((args.Delta > 0) ? 0.1 : -0.1);
        }

        /// <summary>
        /// Scrolls the viewer to its top-left corner, then renders MyDesigner to a WPF bitmap,
        /// converts it to a System.Drawing bitmap and draws that into a metafile recorded against
        /// the bitmap's device context.
        /// </summary>
        public Metafile DrawToMetafile()
        {
            DesignerCanvas_ScrollViewer.ScrollToHome();
            DesignerCanvas_ScrollViewer.ScrollToLeftEnd();
            var bitmap = MakeSystemDrawingBitmap(MakeRenderTargetBitmap(MyDesigner));
            using (var graphics = Graphics.FromImage(bitmap))
            {
                // The frame covers the full bitmap in GDI-compatible units, and EmfPlusDual writes
                // both EMF and EMF+ records.
                var image = new Metafile(graphics.GetHdc(),
                    RectangleF.FromLTRB(0f, 0f, (float)bitmap.Width, (float)bitmap.Height),
                    System.Drawing.Imaging.MetafileFrameUnit.GdiCompatible,
                    System.Drawing.Imaging.EmfType.EmfPlusDual);
                using (var imageGraphics = Graphics.FromImage(image))
                {
                    imageGraphics.DrawImage(bitmap, 0, 0, bitmap.Width, bitmap.Height);
                }
                // Runs after imageGraphics is disposed, so recording into the metafile is finished
                // before the device context is released.
                graphics.ReleaseHdc();

                // The returned Metafile wraps the enhanced-metafile handle, and deleteEmf true
                // makes it responsible for deleting that handle.
                return new Metafile(image.GetHenhmetafile(), true);
            }
        }

        private static System.Windows.Media.Imaging.RenderTargetBitmap MakeRenderTargetBitmap(UIElement element)
        {
            // Pixel size and DPI are both doubled: a 400.2 by 300 element rounds up to 401 by 300,
            // giving 802 by 600 pixels at 192 DPI.
            const int factor = 2;
            var bitmap = new RenderTargetBitmap((int)Math.Ceiling(element.RenderSize.Width) * factor, (int)Math.Ceiling(element.RenderSize.Height) * factor,
                96 * factor, 96 * factor, PixelFormats.Pbgra32);
            bitmap.Render(element);
            return bitmap;
        }

        private static System.Drawing.Bitmap MakeSystemDrawingBitmap(System.Windows.Media.Imaging.RenderTargetBitmap wpfBitmap)
        {
            var encoder = new BmpBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(wpfBitmap));
            // The stream is not disposed, because a System.Drawing.Bitmap built from a stream
            // needs it for as long as the bitmap exists.
            var memoryStream = new MemoryStream();
            encoder.Save(memoryStream);
            return new System.Drawing.Bitmap(memoryStream);
        }

        private void NormalContextMenu_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // With Ctrl held, the menu is suppressed only when the sender is a DesignerCanvas, and
            // the event is marked handled so it does not open.
            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
                if (sender is DesignerCanvas)
                {
                    (sender as DesignerCanvas).ContextMenu.IsOpen = false;
                    e.Handled = true;
                }
        }
    }
}
