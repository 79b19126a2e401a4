using System.Windows;
using System.Windows.Interop;

namespace garveLin.ProcessDesigner.Misc
{
    /// <summary>
    /// A dialog window shown at a screen position, owned by the window of the element that opens
    /// it, or, when that element lives in a Windows Forms host, by the active form.
    /// </summary>
    public class WinformsAppHostedDialogWindow : Window
    {
        public bool? ShowDialog(DependencyObject owner, Point position)
        {
            var ownerWindow = owner as Window ?? GetWindow(owner);
            if (ownerWindow != null)
                Owner = ownerWindow;
            else if (System.Windows.Forms.Form.ActiveForm != null)
                new WindowInteropHelper(this).Owner = System.Windows.Forms.Form.ActiveForm.Handle;
            WindowStartupLocation = WindowStartupLocation.Manual;
            Left = position.X;
            Top = position.Y;
            return ShowDialog();
        }
    }
}
