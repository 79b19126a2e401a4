/*
 * Editor panel for an action that runs immediately on a connection. Its buttons pass the designed
 * connection to the base class to select or edit a script. Key presses in the ordering box are
 * filtered so that only digits and editing or navigation keys get through, and each blocked key
 * sounds a system beep through the Win32 MessageBeep function.
 */
namespace eAgentur.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    using System.Runtime.InteropServices;
    using System.Windows;
    using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;
    using System.Windows.Input;

    public partial class ConnectionAction_immediate : StateMachineActionItemsDesignerBase
    {
        [DllImport("user32.dll", EntryPoint = "MessageBeep")]
        public static extern bool MessageBeep(uint beepType);


        public ConnectionAction_immediate()
        {
            this.DataContext = this;
            InitializeComponent();
        }

        protected override void UpdateUI()
        {
            base.UpdateUI();
        }

        private void buttonSelectScript_Click(object sender, RoutedEventArgs e)
        {
            this.ShowSelectScript(sender, this.DesignedConnection);
        }

        private void buttonEditScript_Click(object sender, RoutedEventArgs e)
        {
            this.EditScript(sender, this.DesignedConnection);
        }

        /// <summary>
        /// Blocks any key that is neither a top-row nor a numpad digit nor Home, End, Left, Right,
        /// Delete, Backspace or Tab. The filter applies only when no modifier is held, so any key
        /// combined with Shift, Ctrl or Alt passes.
        /// </summary>
        private void textboxOrdering_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if ((e.Key < Key.D0 || e.Key > Key.D9) && (e.Key < Key.NumPad0 || e.Key > Key.NumPad9)
            && (e.Key != Key.Home && e.Key != Key.End && e.Key != Key.Right && e.Key != Key.Left
            && e.Key != Key.Delete && e.Key != Key.Back && e.Key != Key.Tab)
            && e.KeyboardDevice.Modifiers == 0)
            {
                e.Handled = true;
                MessageBeep(0x30);
            }
        }
    }
}
