/*
 * Code-behind for a WPF designer control that binds to itself and passes its select-script,
 * edit-script and edit-translation button clicks to base-class helpers, each time with the base
 * class's DesignedConnection.
 */
using garveLin.ProcessDesigner.Misc;
using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;

using System.Windows;
using System.Windows.Controls;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
	public partial class ConnectionAction_script : StateMachineActionItemsDesignerBase
	{
		public ConnectionAction_script()
		{
			// DataContext points at the control itself, so the XAML bindings resolve against this
			// control's own members.
			this.DataContext = this;
			InitializeComponent();
		}
		private void buttonSelectScript_Click(object sender, RoutedEventArgs e)
		{
			base.ShowSelectScript(sender, base.DesignedConnection);
		}
		private void buttonEditScript_Click(object sender, RoutedEventArgs e)
		{
			base.EditScript(sender, base.DesignedConnection);
		}
		private void buttonEditTranslation_Click(object sender, RoutedEventArgs e)
		{
			base.EditTranslation(sender, base.DesignedConnection);
		}
	}
}
