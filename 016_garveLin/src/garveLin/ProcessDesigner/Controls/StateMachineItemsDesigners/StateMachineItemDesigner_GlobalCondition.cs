/*
 * Editor panel for a global-condition item in the state machine designer: it acts as its own data
 * source, so the XAML binds to DesignedStatusItem and to the list properties of the base class.
 * Changing the designed item or the list provider raises change notifications so those bindings
 * refresh. The button handlers fill text boxes from a multi-select user popup, a color dialog or a
 * fixed default color, or open translation editing for the current item.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using mimevel.interfaces;
using Mimevel.Wpf.DiagramDesigner.StateMachineItems;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    /// <summary>
    /// Interaction logic for StateMachineItemDesigner_GlobalCondition.xaml
    /// </summary>
    public partial class StateMachineItemDesigner_GlobalCondition : StateMachineItemsDesignerBase
    {
        public StateMachineItemDesigner_GlobalCondition()
        {
            // Set before InitializeComponent so that bindings resolve against this control as soon
            // as they are created.
            this.DataContext = this;
            InitializeComponent();
        }



        public override void SaveChanges()
        {
            // Saving only calls the base UpdateUI; no other state is written here.
            base.UpdateUI();
        }

        protected override void UpdateUI()
        {
            base.UpdateUI();

        }

        public override mimevel.interfaces.IUIListProvider listProvider
        {
            set
            {
                // Notifications are raised only when the provider really changes, so bound lists
                // reload just once per new provider.
                if (base.listProvider != value)
                {
                    base.listProvider = value;
                    OnNotifyPropertyChanged("AvailableUserNames");
                    OnNotifyPropertyChanged("AvailableCustomForms");
                }
            }

        }


        public Mimevel.Wpf.DiagramDesigner.StateMachineItems.StateMachineItemGlobalCondition DesignedStatusItem
        {
            get
            {
                if (designedItem == null)
                    return null;

                // Returns null when no item is being designed, or when the item's content is not a
                // global condition.
                return ((Mimevel.Wpf.DiagramDesigner.DesignerItem)designedItem).Content as Mimevel.Wpf.DiagramDesigner.StateMachineItems.StateMachineItemGlobalCondition;

            }
        }



        protected override void OnNotifyDesignedItemChanged()
        {

            base.OnNotifyDesignedItemChanged();
            // DesignedStatusItem is derived from designedItem, so the bindings that use it must be
            // told to refresh too.
            OnNotifyPropertyChanged("DesignedStatusItem");

        }

        private void buttonTargetUsers_Multiselect_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Entries are key/value pairs; keys are stored in the text box and values are shown in
            // the popup.
            var targeUsers = _listProvider.ProvideListFor("ZU_Name");
            var parentGrid = System.Windows.Media.VisualTreeHelper.GetParent(sender as Button) as Grid;
            // The target text box is taken to be the first child of the button's parent grid.
            var textZUName = System.Windows.Media.VisualTreeHelper.GetChild(parentGrid, 0) as TextBox;
            // Existing text may be separated by ',' or ';', but the result is always written back
            // comma-separated.
            var selectedUsers = textZUName.Text.Split(new char[] { ',', ';' });
            //Selektierbares Liste erstellen und Popup öffnen
            List<MultiSelectPopupWindow.SelectableItem> selectableCollection =
                new List<MultiSelectPopupWindow.SelectableItem>(targeUsers.Count);
            foreach (var kv in targeUsers)
                selectableCollection.Add(new MultiSelectPopupWindow.SelectableItem
                { Selected = selectedUsers.Contains(kv.Key), Name = kv.Value, obj = kv });
            var d = new MultiSelectPopupWindow(selectableCollection);
            var isTop = GetDialogPositionRelativeToRightOfButton(d, sender as System.Windows.Controls.Button);
            var result = d.ShowDialog(this, isTop);
            if (result ?? false)
            {
                targeUsers = d.GetCheckedList();
                var userIdComma = string.Join(",", targeUsers.Select(l => l.Key).ToArray());
                textZUName.Text = userIdComma;
            }
        }


        private void PickColor_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var colorPicker = new System.Windows.Forms.ColorDialog();
            if (colorPicker.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Converts the WinForms color to a WPF brush, keeping alpha and the RGB channels.
                Brush backgroundColorBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(colorPicker.Color.A, colorPicker.Color.R, colorPicker.Color.G, colorPicker.Color.B));
                if (designedItem != null)
                {
                    var designerItem = (Mimevel.Wpf.DiagramDesigner.DesignerItem)designedItem;
                    // The brush text goes into the text box as an #AARRGGBB hex string; nothing
                    // changes if no item is being designed.
                    txtBoxColor.Text = backgroundColorBrush.ToString();
                }

            }
        }
        private void SetDefaultColor_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (designedItem != null)
            {
                var designerItem = (Mimevel.Wpf.DiagramDesigner.DesignerItem)designedItem;
                // Writes the orange brush's hex text into the color box, restoring the default
                // color, but only while an item is being designed.
                txtBoxColor.Text = System.Windows.Media.Brushes.Orange.ToString();
            }
        }

        private void buttonEditTranslation_Click(object sender, RoutedEventArgs e)
        {
            EditTranslation(sender, DesignedStatusItem);
        }




    }
}
