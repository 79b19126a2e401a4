/*
 * Dialog for an ordered selection: double-clicking an available entry appends it to the selected
 * list, double-clicking a selected entry removes it, and the up/down buttons move the highlighted
 * entry by one place. GetSelectedList returns the edited collection, and the buttons set
 * DialogResult to true or false.
 */
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
	/// <summary>
	/// Interaktionslogik für OrderedMultiSelectPopupWindow.xaml
	/// </summary>
	public partial class OrderedMultiSelectPopupWindow : garveLin.ProcessDesigner.Misc.WinformsAppHostedDialogWindow
	{

		private ObservableCollection<KeyValuePair<string, string>> availableList;
		private ObservableCollection<KeyValuePair<string, string>> selectedList;

		/// <summary>
		/// Both collections are kept by reference, so every add, removal and move changes the
		/// caller's selectedList at once, whatever the DialogResult turns out to be.
		/// </summary>
		public OrderedMultiSelectPopupWindow(ObservableCollection<KeyValuePair<string, string>> availableList, ObservableCollection<KeyValuePair<string, string>> selectedList)
		{
			this.availableList = availableList;
			this.selectedList = selectedList;

			InitializeComponent();
		}

		public ObservableCollection<KeyValuePair<string, string>> GetSelectedList()
		{
			return selectedList;
		}

		private void OK_Click(object sender, RoutedEventArgs e)
		{
			this.DialogResult = true;
			this.Close();
		}
		private void Abbrechen_Click(object sender, RoutedEventArgs e)
		{
			this.DialogResult = false;
			this.Close();
		}

		private void availableItems_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			var item = this.availableItems.SelectedItem;
			if (item == null) return;
			// availableList is not changed, so the same entry can be added more than once.
			this.selectedList.Add((KeyValuePair<string, string>)item);
		}

		private void ListSelectedItems_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			if (this.ListSelectedItems.SelectedIndex == -1) return;
			// Removing by index takes out exactly the highlighted row.
			this.selectedList.RemoveAt(this.ListSelectedItems.SelectedIndex);
		}

		private void buttonMoveUp_Click(object sender, RoutedEventArgs e)
		{
			if (this.ListSelectedItems.SelectedIndex == -1) return;

			int idx = this.ListSelectedItems.SelectedIndex - 1;
			// At index 0 there is no place above, so nothing moves.
			if (idx < 0) return;

			var item = this.selectedList[this.ListSelectedItems.SelectedIndex];
			this.selectedList.Remove(item);
			// With the item taken out, reinserting at idx puts it one place higher. For example,
			// index 2 goes to index 1.
			this.selectedList.Insert(idx, item);
		}

		private void buttonMoveDown_Click(object sender, RoutedEventArgs e)
		{
			if (this.ListSelectedItems.SelectedIndex == -1) return;

			int idx = this.ListSelectedItems.SelectedIndex + 1;
			// For example, with 3 items and index 2 highlighted, idx is 3, which is past the last
			// index 2, so nothing moves.
			if (idx > this.selectedList.Count - 1) return;

			var item = this.selectedList[this.ListSelectedItems.SelectedIndex];
			this.selectedList.Remove(item);
			this.selectedList.Insert(idx, item);
		}
	}
}
