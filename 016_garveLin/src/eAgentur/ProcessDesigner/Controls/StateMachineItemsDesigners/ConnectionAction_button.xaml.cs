/*
 * Lets a connection's button action be edited, with the control as its own binding source. The
 * edit-translation button passes the designed connection to the base class's EditTranslation.
 */
namespace eAgentur.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    using System.Windows;
    using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;

    public partial class ConnectionAction_button : StateMachineActionItemsDesignerBase
    {
        public ConnectionAction_button()
        {
            this.DataContext = this;
            InitializeComponent();
        }

        protected override void UpdateUI()
        {
            var con = this.designedItem;
        }

        private void buttonEditTranslation_Click(object sender, RoutedEventArgs e)
        {
            this.EditTranslation(sender, this.DesignedConnection);
        }
    }
}
