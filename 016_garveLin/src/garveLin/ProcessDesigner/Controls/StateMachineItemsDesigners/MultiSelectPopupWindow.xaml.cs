/*
 * Checkbox-style multi-select dialog. Each entry is wrapped in a SelectableItem whose Selected
 * flag the view toggles, and GetCheckedList returns the original key/value pairs of the checked
 * entries after the dialog closes. OK and a list double-click set DialogResult to true, Abbrechen
 * sets it to false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;
using System.ComponentModel;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
	/// <summary>
	/// Interaktionslogik für MultiSelectPopupWindow.xaml
	/// </summary>
	public partial class MultiSelectPopupWindow : garveLin.ProcessDesigner.Misc.WinformsAppHostedDialogWindow
	{
		private List<SelectableItem> list;
		private DateTime mouseDownTime;

		public MultiSelectPopupWindow(List<KeyValuePair<string, string>> list) {
			this.list = new List<SelectableItem>(list.Count);
			foreach (var item in list) {
				// The original pair is kept in obj so GetCheckedList can cast it back.
				this.list.Add(new SelectableItem(){ Selected = false, Name = item.Value, obj = item });
			}
			InitializeComponent();
		}

		/// <summary>
		/// Uses the caller's list as is, so every obj must hold a KeyValuePair&lt;string,
		/// string&gt;, or the cast in GetCheckedList throws.
		/// </summary>
		public MultiSelectPopupWindow(List<SelectableItem> list)
		{
			this.list = list;
			InitializeComponent();
		}

		public List<KeyValuePair<string, string>> GetCheckedList()
		{
			return list.Where(selectableItem => selectableItem.Selected).Select(selectableItem => (KeyValuePair<string, string>)selectableItem.obj).ToList();
		}

		private void ListView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			OK_Click(sender, e);
		}

		public class SelectableItem : INotifyPropertyChanged
		{
			private bool selected;
			private string name;
			public object obj;

			public bool Selected
			{
				get { return this.selected; }
				set {
					this.selected = value;
					// Only Selected raises PropertyChanged, so a changed Name does not refresh a
					// bound view.
					this.OnPropertyChanged("Selected");
				}
			}

			public string Name
			{
				get { return this.name; }
				set
				{
					this.name = value;
				}
			}

			protected void OnPropertyChanged(string name)
			{
				if (this.PropertyChanged != null)
				{
					this.PropertyChanged(this, new PropertyChangedEventArgs(name));
				}
			}

			public event PropertyChangedEventHandler PropertyChanged;
		}

		public List<SelectableItem> List { get { return this.list; } } 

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
