/*
 * Editor panel for a connection action's common attributes. Allowed attributes are picked in a
 * multi-select popup whose choices come from the list provider, and the chosen keys are written
 * back as comma-separated text. The foreign-process variant first needs a process from
 * cbFieldA2809, whose ID is then passed to the provider. The processes behind that combo are held
 * in AvailableProcesses. They are loaded when the list provider is set and again each time the
 * dropdown opens, and entries are only ever added. The sort box accepts only input that keeps its
 * text a valid integer.
 */
namespace eAgentur.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;
    using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;

    public partial class ConnectionAction_commonAttributes : StateMachineActionItemsDesignerBase
    {
        private const string PZ_TableID = "A0";
        /// <summary>
        /// Bound list of processes. It is kept as one instance and only appended to, so controls
        /// bound to it see each addition; entries that later vanish from the provider stay in it.
        /// </summary>
        private ObservableCollection<KeyValuePair<string, string?>> availableProcesses = new ObservableCollection<KeyValuePair<string, string?>>();

        public ConnectionAction_commonAttributes()
        {
            this.DataContext = this;
            InitializeComponent();
        }

        protected override void UpdateUI()
        {
            var con = this.designedItem;
        }

        /// <summary>
        /// Runs once a list provider is available, because UpdateAvailableProcessesList does
        /// nothing while _listProvider is null.
        /// </summary>
        protected override void OnListProviderSet()
        {
            this.UpdateAvailableProcessesList();
        }

        internal void buttonStateMachineActionAllowedAttributes_Multiselect_Click(object sender, RoutedEventArgs e)
        {
            this.SelectAttributes(sender, "StateMachineActionAllowedAttributes", null);
        }

        /// <summary>
        /// Needs the button's parent to be a Grid whose first child is the TextBox holding the
        /// current selection. The current text is split on ',' and ';' without trimming, so a key
        /// matches only if written exactly. For example, "A1;A2" pre-checks A1 and A2, while "A1,
        /// A2" pre-checks only A1.
        /// </summary>
        internal void SelectAttributes(object sender, string attributName, string? processID)
        {
            var possibleAttributes = this._listProvider.ProvideListForEx("PossibleAttributes", processID);

            var textbox = VisualTreeHelper.GetChild(VisualTreeHelper.GetParent(sender as Button) as Grid, 0) as TextBox;
            var wnt = textbox.Text.Split(new char[] { ',', ';' }).ToArray();

            // The popup shows each attribute's value, and the whole pair is kept in obj so the
            // chosen keys can be read back.
            List<MultiSelectPopupWindow.SelectableItem> checklist = new List<MultiSelectPopupWindow.SelectableItem>(possibleAttributes.Count);
            foreach (var attr in possibleAttributes)
            {
                checklist.Add(new MultiSelectPopupWindow.SelectableItem()
                {
                    Selected = wnt.Contains(attr.Key),
                    Name = attr.Value,
                    obj = attr,
                });
            }

            var popup = new MultiSelectPopupWindow(checklist);

            Point pos = StateMachineItemsDesignerBase.GetDialogPositionRelativeToRightOfButton(popup, sender as Button);
            var result = popup.ShowDialog(this, pos);
            // Cancelling or closing the popup leaves the text box unchanged; on OK it is
            // overwritten with the checked keys joined by commas.
            if (result.HasValue && result.Value)
            {
                possibleAttributes = popup.GetCheckedList();
                string s = string.Join(",", possibleAttributes.Select(l => l.Key).ToArray());
                textbox.Text = s;
            }
        }

        private void cbFieldA2809_DropDownOpened(object sender, System.EventArgs e)
        {
            this.UpdateAvailableProcessesList();
        }

        /// <summary>
        /// Fills the list in place. A first call adds a placeholder with a null key, and each
        /// provider row (key, value) then adds two entries: (value, "") and (key, value). For
        /// example, row ("P1", "G") adds ("G", "") and ("P1", "G"). Duplicates are judged by key
        /// alone, so repeated calls with unchanged data add nothing, and a second row with value
        /// "G" adds no second ("G", "").
        /// </summary>
        private void UpdateAvailableProcessesList()
        {
            if (this._listProvider == null) return;

            if (availableProcesses.Count == 0) availableProcesses.Add(new KeyValuePair<string, string?>(null, null));

            foreach (var pz in this._listProvider.ProvideListFor(PZ_TableID))
            {
                var v = new KeyValuePair<string, string?>(pz.Value, "");
                if (!availableProcesses.Contains(v, KeyValuePairKeyComparer.Instance))
                    availableProcesses.Add(v);

                var v1 = new KeyValuePair<string, string?>(pz.Key, pz.Value);
                if (!availableProcesses.Contains(v1, KeyValuePairKeyComparer.Instance))
                    availableProcesses.Add(v1);
            }
        }

        public ObservableCollection<KeyValuePair<string, string?>> AvailableProcesses
        {
            get
            {
                if (this.availableProcesses == null)
                {
                    this.UpdateAvailableProcessesList();
                }

                return this.availableProcesses;
            }
        }

        /// <summary>
        /// Treats two pairs as equal when their keys are equal, ignoring the values. A null key
        /// hashes to 0, which lets the null-key placeholder be compared.
        /// </summary>
        class KeyValuePairKeyComparer : IEqualityComparer<KeyValuePair<string, string?>>
        {
            public bool Equals(KeyValuePair<string, string?> x, KeyValuePair<string, string?> y)
            {
                return x.Key == y.Key;
            }

            public int GetHashCode(KeyValuePair<string, string?> obj)
            {
                if (obj.Key == null) return 0;
                return obj.Key.GetHashCode();
            }

            private static KeyValuePairKeyComparer _instance = new KeyValuePairKeyComparer();
            public static KeyValuePairKeyComparer Instance => _instance;
        }

        /// <summary>
        /// The combo's selected value is the process ID; with nothing selected, a message is shown
        /// and no popup opens.
        /// </summary>
        private void buttonStateMachineActionAllowedForeignProcessAttributes_Multiselect_Click(object sender, RoutedEventArgs e)
        {
            string? processID = (string?)this.cbFieldA2809.SelectedValue;
            if (processID == null)
            {
                MessageBox.Show("Es ist kein Fremdprozess ausgewählt");
                return;
            }

            this.SelectAttributes(sender, "StateMachineActionAllowedAttributes", processID);
        }


        /// <summary>
        /// Builds the text as it would be after this input and rejects the input unless that text
        /// parses as an int. For example, "12" with "a" typed at the end gives "12a" and is
        /// blocked. Selected text that the input would replace is not removed before the check.
        /// </summary>
        private void SortBox_OnPreviewTextInput(object sender, TextCompositionEventArgs e)
        {
            var tb = sender as TextBox;
            ///Get complete text when key pressed.
            string text = tb.Text.Insert(tb.SelectionStart, e.Text);
            int res;
            ///Do not allow handled keys
            e.Handled = !int.TryParse(text, out res);
        }
    }
}
