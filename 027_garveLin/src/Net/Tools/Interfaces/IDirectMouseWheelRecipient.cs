using System.Windows.Forms;

namespace garveLin.Net.Tools.Interfaces
{
    /// <summary>
    /// A control that turns the mouse wheel (with Ctrl) into zoom requests instead of scrolling.
    /// </summary>
    public interface IDirectMouseWheelRecipient
    {
        event MouseEventHandler Zoom;
    }
}
