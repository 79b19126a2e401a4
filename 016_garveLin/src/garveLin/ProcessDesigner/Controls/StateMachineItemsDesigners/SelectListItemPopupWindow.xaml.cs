/*
 * Single-choice dialog over a list of strings: the given item starts out selected, and
 * GetSelectedItem reads the listbox choice after the dialog closes. OK or a double-click sets
 * DialogResult to true, Abbrechen sets it to false.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
	/// <summary>
	/// Interaktionslogik für SelectListItemPopupWindow.xaml
	/// </summary>
	public partial class SelectListItemPopupWindow : garveLin.ProcessDesigner.Misc.WinformsAppHostedDialogWindow
	{
		private List<string> list;

		public SelectListItemPopupWindow(List<string> list, string selectedItem)
		{
			this.DataContext = this;
			this.list = list;
			InitializeComponent();
			// This runs after InitializeComponent, because listbox only exists once the XAML has
			// loaded.
			listbox.SelectedItem = selectedItem;
		}

		public string GetSelectedItem()
		{
			// Returns null when nothing is selected.
			return (string)listbox.SelectedItem;
		}

		public List<string> List { get { return this.list; } }

		private void ListBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			OK_Click(sender, e);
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
	}
}
