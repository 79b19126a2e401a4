using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Mimevel.Wpf.DiagramDesigner;
using Mimevel.Wpf.DiagramDesigner.StateMachineItems;
using mimevel.interfaces;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    /// <summary>
    /// Base of the property editors of a diagram element: it holds the edited element and the list
    /// provider of the program, and opens the program's editors for translations, scripts and reports.
    /// </summary>
    public class StateMachineItemsDesignerBase : UserControl, INotifyPropertyChanged
    {
        /// <summary>Process states and connections are stored in tables A1 and A2.</summary>
        private const string StateTableID = "A1";
        private const string ConnectionTableID = "A2";
        private const string ReportTableID = "90";
        private const string ScriptListID = "script";

        protected object designedItem;
        protected IUIListProvider _listProvider;

        public event PropertyChangedEventHandler PropertyChanged;

        public object DesignedItem
        {
            get => designedItem;
            set
            {
                designedItem = value;
                OnNotifyDesignedItemChanged();
                UpdateUI();
            }
        }

        public virtual IUIListProvider listProvider
        {
            get => _listProvider;
            set
            {
                _listProvider = value;
                OnListProviderSet();
            }
        }

        protected virtual void UpdateUI()
        {
        }

        protected virtual void OnListProviderSet()
        {
        }

        /// <summary>
        /// The editors bind two-way, so the element already holds what was typed.
        /// </summary>
        public virtual void SaveChanges()
        {
        }

        protected virtual void OnNotifyDesignedItemChanged() => OnNotifyPropertyChanged(nameof(DesignedItem));

        protected void OnNotifyPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        /// <summary>
        /// Opens the translation of a connection or a state element.
        /// </summary>
        protected void EditTranslation(object sender, object item)
        {
            if (item is Connection connection)
                _listProvider?.EditTranslation(ConnectionTableID, connection.Key);
            else if (item is StateMachineItem state)
                _listProvider?.EditTranslation(StateTableID, state.Key);
        }

        /// <summary>
        /// The script parameter reads "table/name", e.g. "33/Rechnung"; the program opens that script.
        /// </summary>
        protected void EditScript(object sender, Connection connection)
        {
            var parts = (connection?.StateMachineActionParameter ?? "").Split(new[] { '/' }, 2);
            if (parts.Length == 2)
                _listProvider?.ShowRecord(parts[0], parts[1]);
        }

        /// <summary>
        /// Lets the user pick one of the program's scripts as the connection's parameter.
        /// </summary>
        protected void ShowSelectScript(object sender, Connection connection)
        {
            if (_listProvider == null || connection == null) return;
            var scripts = _listProvider.ProvideListFor(ScriptListID).Select(s => s.Key).ToList();
            var popup = new SelectListItemPopupWindow(scripts, connection.StateMachineActionParameter);
            if (popup.ShowDialog(this, GetDialogPositionRelativeToRightOfButton(popup, sender as Button)) == true)
                connection.StateMachineActionParameter = popup.GetSelectedItem();
        }

        protected void EditReport(object sender, string reportId) => _listProvider?.ShowRecord(ReportTableID, reportId);

        /// <summary>
        /// The screen position (in device independent units) just right of the button's top edge.
        /// </summary>
        public static Point GetDialogPositionRelativeToRightOfButton(Window window, Button button)
        {
            var screen = button.PointToScreen(new Point(button.ActualWidth, 0));
            var source = PresentationSource.FromVisual(button);
            return source?.CompositionTarget != null ? source.CompositionTarget.TransformFromDevice.Transform(screen) : screen;
        }
    }

    /// <summary>
    /// Base of the editors of a connection's action.
    /// </summary>
    public class StateMachineActionItemsDesignerBase : StateMachineItemsDesignerBase
    {
        public Connection DesignedConnection => designedItem as Connection;

        protected override void OnNotifyDesignedItemChanged()
        {
            base.OnNotifyDesignedItemChanged();
            OnNotifyPropertyChanged(nameof(DesignedConnection));
        }
    }
}
