/*
 * Shows the editors that fit the current selection in a scrolling stack. Setting Instance clears
 * the stack and rebuilds it: a count line for a list, the global-condition editor for a designer
 * item holding a global condition, or, for a connection, the common editor followed by the editor
 * picked by its action type. SetFocusToProperty later searches these editors for text boxes.
 */
using System.Collections;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using eAgentur.ProcessDesigner.Controls.StateMachineItemsDesigners;
using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;
using Mimevel.Wpf.DiagramDesigner;
using Mimevel.Wpf.DiagramDesigner.StateMachineItems;
using mimevel.interfaces;

namespace eAgentur.ProcessDesigner.Controls
{
    /// <summary>
    /// The property panel of the designer: it shows the editors for the selected element, a global
    /// condition or a connection (its common attributes and the editor of its action type).
    /// </summary>
    public class StateMachineItemConfigurationControl : UserControl
    {
        private readonly StackPanel editors = new StackPanel();
        private object instance;

        public StateMachineItemConfigurationControl()
        {
            Content = new ScrollViewer { Content = editors, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
        }

        /// <summary>
        /// Copied into each editor when it is added, so it must be set before Instance; a later
        /// change does not reach editors already shown.
        /// </summary>
        public IUIListProvider listProvider { get; set; }

        public object Instance
        {
            get => instance;
            set
            {
                // Stored before the editors are built, because AddEditor hands this field to each
                // of them.
                instance = value;
                editors.Children.Clear();
                // Any other value, null included, or a designer item whose content is not a global
                // condition, leaves the panel empty.
                if (value is IList list)
                    editors.Children.Add(new TextBlock { Text = list.Count + " Elemente ausgewählt", Margin = new Thickness(4) });
                else if (value is DesignerItem item && item.Content is StateMachineItemGlobalCondition)
                    AddEditor(new StateMachineItemDesigner_GlobalCondition());
                else if (value is Connection connection)
                {
                    AddEditor(new ConnectionAction_commonAttributes());
                    var actionEditor = ActionEditor(connection.StateMachineActionType);
                    if (actionEditor != null)
                        AddEditor(actionEditor);
                }
            }
        }

        private static StateMachineItemsDesignerBase ActionEditor(string actionType)
        {
            // Matches the exact, case-sensitive type name; null or any other text returns null, so
            // the connection then shows only the common editor.
            switch (actionType)
            {
                case "button": return new ConnectionAction_button();
                case "immediate": return new ConnectionAction_immediate();
                case "report": return new ConnectionAction_report();
                case "script": return new ConnectionAction_script();
                case "timeout": return new ConnectionAction_timeout();
                default: return null;
            }
        }

        private void AddEditor(StateMachineItemsDesignerBase editor)
        {
            // The provider goes in before the item, so UpdateUI, run by the DesignedItem setter,
            // already has it.
            editor.listProvider = listProvider;
            editor.DesignedItem = instance;
            editors.Children.Add(editor);
        }

        /// <summary>
        /// Puts the focus into the index-th (1-based) text box of the editors.
        /// </summary>
        public void SetFocusToProperty(int index)
        {
            // Skip with zero or a negative count skips nothing, so index 0 also focuses the first
            // box; an index past the last box finds null and nothing happens.
            var box = FindTextBoxes(editors).Skip(index - 1).FirstOrDefault();
            box?.Focus();
        }

        private static System.Collections.Generic.IEnumerable<TextBox> FindTextBoxes(DependencyObject parent)
        {
            // Depth first over logical children only, each parent before its descendants; text
            // boxes that exist only inside control templates are not found.
            foreach (var child in LogicalTreeHelper.GetChildren(parent).OfType<DependencyObject>())
            {
                if (child is TextBox box)
                    yield return box;
                foreach (var inner in FindTextBoxes(child))
                    yield return inner;
            }
        }
    }
}
