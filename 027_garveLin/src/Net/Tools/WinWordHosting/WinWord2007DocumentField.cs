using garveLin.Net.Tools.WinWordInterop;

namespace garveLin.Net.Tools.WinWordHosting
{
    /// <summary>
    /// The description of a form field read from the hosted document.
    /// </summary>
    public class WinWord2007DocumentField : WinWord2007DocumentFieldDescription
    {
        public WinWord2007DocumentField(FormField field)
        {
            Name = field.Name;
            Formula = field.StatusText;
            DefaultText = field.TextInput.Default;
            Text = field.Result;
        }
    }
}
