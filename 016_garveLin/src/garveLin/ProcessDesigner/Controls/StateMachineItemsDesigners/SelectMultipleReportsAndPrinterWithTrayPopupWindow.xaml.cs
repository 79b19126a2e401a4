/*
 * Lets the user build an ordered list of reports, each with an optional printer and a set of print
 * flags, from a sorted list of available reports, and set three on/off options for the whole list.
 * Adding a report puts a copy of it into the caller's selected collection, so the dialog edits
 * that collection directly and the caller reads it back afterwards. Selecting an entry turns on
 * the printer combo box and the flags text box and loads the entry's values into them; their
 * change handlers then write edits straight back to the selected entry. The three options are
 * recorded by the checkbox handlers and read through IsImmediate, IsSign and IsSynchronous.
 */
using garveLin.ProcessDesigner.Misc;
using mimevel.common.csharp;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;
using mimevel.interfaces;
using System.Collections.ObjectModel;

namespace garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    /// <summary>
    /// Interaction logic for SelectMultipleReportsAndPrinterWithTrayPopupWindow.xaml
    /// </summary>
    public partial class SelectMultipleReportsAndPrinterWithTrayPopupWindow : WinformsAppHostedDialogWindow
    {
        /// <summary>
        /// Source for the left-hand list; entries here are only read and copied, never edited.
        /// </summary>
        List<ReportWithPrinterSettings> availableList;
        /// <summary>
        /// Owned by the caller and changed in place by add, remove and move, so those changes reach
        /// the caller even if the dialog is cancelled.
        /// </summary>
        ObservableCollection<ReportWithPrinterSettings> selectedList;
        /// <summary>
        /// Set only by the checkbox handlers below; the constructor parameters of the same names
        /// only set the checkboxes.
        /// </summary>
        bool immediate;
        bool sign;
        bool synchronous;

        public SelectMultipleReportsAndPrinterWithTrayPopupWindow(bool immediate, bool sign, bool synchronous, List<ReportWithPrinterSettings> availableList, ObservableCollection<ReportWithPrinterSettings> selectedList, IUIListProvider printerListProvider)
        {
            this.availableList = availableList;
            this.selectedList = selectedList;

            InitializeComponent();
            // An empty first entry lets the user clear an entry's printer by choosing it.
            comboBoxPrinter.Items.Add("");
            foreach (var p in printerListProvider.ProvideListFor("printers")!)
                comboBoxPrinter.Items.Add(p.Key);
            // Printer and flags stay disabled until an entry in the selected list is picked,
            // because there is nothing to edit yet.
            SetPrinterAndFlagsEnable(false);

            chkImmediate.IsChecked = immediate;
            chkSign.IsChecked = sign;
            chkSynchronous.IsChecked = synchronous;
        }

        public ICollectionView AvailableList
        {
            get
            {
                // Returns the shared default view of availableList, sorted ascending by Name.
                var view = CollectionViewSource.GetDefaultView(availableList);
                view.SortDescriptions.Add(new SortDescription("Name",
                                                               ListSortDirection.Ascending));
                return view;
            }
        }

        public ObservableCollection<ReportWithPrinterSettings> SelectedList
            =>selectedList;

        public bool IsImmediate => immediate;
        public bool IsSign => sign;
        public bool IsSynchronous => synchronous;

        //Properties der einzelnen Berichte, haben sie wir hier unten implementiert
        public class ReportWithPrinterSettings : INotifyPropertyChanged
        {
            /// <summary>
            /// Name packs these three fields into one ';'-separated string, which the setter splits
            /// apart again.
            /// </summary>
            string reportname;
            string printer;
            string flags;

            public Pair<string,string> reportIdAndName;
            public string Name
            {
                // Joins report name, printer and flags with ';' through ArrayTools.JoinNotEmpty.
                get => ArrayTools.JoinNotEmpty(";", reportname, printer, flags);
                // Parses the packed form: the first part is the report name, a part containing ':'
                // becomes the printer (a later one overwrites an earlier one), and every other
                // non-blank part is a flag. For example, "R1;P:x;duplex;;color" gives report "R1",
                // printer "P:x" and flags "duplex;color". No PropertyChanged is raised here.
                set
                {
                    printer = "";
                    flags = "";
                    var split = value.Split(';');
                    reportname = split[0];
                    List<string> flagsTemp = new List<string>();
                    for (int i = 1; i < split.Length; i++)
                    {
                        var s = split[i];
                        if (!string.IsNullOrEmpty(s.Trim()))
                        {
                            if (s.Contains(":"))
                                printer = s;
                            else
                                flagsTemp.Add(s);
                        }
                    }
                    flags = string.Join(";", flagsTemp.ToArray());
                }
            }
            public string Report
            {
                get => reportname;
            }
            public string Printer
            {
                get => printer;
                set
                {
                    // Also raises a change for Name, because Name is built from the printer and a
                    // list showing Name must refresh.
                    printer = value;
                    OnPropertyChanged("Printer");
                    OnPropertyChanged("Name");
                }
            }
            public string Flags
            {
                get => flags;
                set
                {
                    flags = value;
                    OnPropertyChanged("Flags");
                    OnPropertyChanged("Name");
                }
            }

            protected void OnPropertyChanged(string name)
            {
                if (PropertyChanged != null)
                    PropertyChanged(this, new
                                          PropertyChangedEventArgs(name));
            }
            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Builds the same packed form as Name, but with the report id from reportIdAndName
            /// instead of the display name.
            /// </summary>
            internal string GetIdWithFlags()
            {
                string repo = reportIdAndName.Key;
                return ArrayTools.JoinNotEmpty(";", repo, Printer, Flags);
            }
        }

        private void OK_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }

        private void Abbrechen_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }

        private void availableItems_MouseClick(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)//Doppelklick
                AddCurrentAvailableItem();
        }

        private void buttonAdd_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            AddCurrentAvailableItem();
        }

        private void AddCurrentAvailableItem()
        {
            // Only one item is taken, the currently selected one.
            var item = (ReportWithPrinterSettings)availableItems.SelectedItem;
            if (item == null)
            {
                System.Windows.MessageBox.Show("Bitte zuerst mindestens einen Bericht zum hinzufügen auswählen");
                return;
            }
            // A new instance is added so that editing its printer or flags does not change the
            // entry in the available list; the same report may be added more than once.
            var newItem = new ReportWithPrinterSettings { Name = item.Name, reportIdAndName = item.reportIdAndName };
            selectedList.Add(newItem);
        }

        private void ListSelectedItems_MouseClick(object sender, MouseButtonEventArgs e)
        {
            // Only a double-click removes the clicked entry; single clicks fall through to normal
            // selection.
            if (e.ClickCount != 2)//Doppelklick
                return;

            if (listSelectedItems.SelectedIndex == -1)
                return;

            selectedList.RemoveAt(listSelectedItems.SelectedIndex);
        }

        private void buttonMoveUp_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (listSelectedItems.SelectedIndex == -1)
                return;

            // Moving the top entry (index 0) up would give -1, so the move is skipped.
            int newIndex = listSelectedItems.SelectedIndex - 1;
            if (newIndex < 0)
                return;
            var item = selectedList[listSelectedItems.SelectedIndex];
            // Remove matches by reference, and every entry is its own instance, so this takes out
            // exactly the entry at the selected index.
            selectedList.Remove(item);
            selectedList.Insert(newIndex, item);
            // Reselects the moved entry so that repeated clicks keep moving the same one.
            listSelectedItems.SelectedIndex = newIndex;
        }

        private void buttonMoveDown_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (listSelectedItems.SelectedIndex == -1)
                return;

            int newIndex = listSelectedItems.SelectedIndex + 1;
            // The last entry cannot move further down.
            if (newIndex > selectedList.Count - 1)
                return;

            var item = selectedList[listSelectedItems.SelectedIndex];
            selectedList.Remove(item);
            selectedList.Insert(newIndex, item);
            listSelectedItems.SelectedIndex = newIndex;
        }

        private void btnSelectFlags_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Built-in flags offered in the popup; key and display text are the same.
            var flags = new List<KeyValuePair<string, string>>();
            flags.Add(new KeyValuePair<string, string>("archive", "archive"));
            flags.Add(new KeyValuePair<string, string>("noarchive", "noarchive"));
            flags.Add(new KeyValuePair<string, string>("duplex", "duplex"));
            flags.Add(new KeyValuePair<string, string>("color", "color"));
            flags.Add(new KeyValuePair<string, string>("tray1", "tray1"));
            flags.Add(new KeyValuePair<string, string>("tray2", "tray2"));
            flags.Add(new KeyValuePair<string, string>("tray3", "tray3"));
            flags.Add(new KeyValuePair<string, string>("aggregate", "aggregate"));
            // The flags text box is found by name through the button's parent grid.
            var parentGrid = System.Windows.Media.VisualTreeHelper.GetParent(sender as System.Windows.Controls.Button) as System.Windows.Controls.Grid;
            var textFlags = parentGrid.FindName("textFlags") as System.Windows.Controls.TextBox;
            var selectedFlags = textFlags.Text.Split(';');
            //hinzufügen alter textFlags-Flags die nicht mehr existieren
            foreach (var f in selectedFlags)
                if (!string.IsNullOrEmpty(f))
                    if (!flags.Where(x => x.Key == f).Select(x => true).FirstOrDefault())
                        flags.Add(new KeyValuePair<string, string>(f, f));
            //Selektierbares Liste erstellen und Popup öffnen
            List<MultiSelectPopupWindow.SelectableItem> selectableCollection =
                new List<MultiSelectPopupWindow.SelectableItem>(flags.Count);
            foreach (var kv in flags)
                selectableCollection.Add(new MultiSelectPopupWindow.SelectableItem
                { Selected = selectedFlags.Contains(kv.Key), Name = kv.Value, obj = kv });
            var d = new MultiSelectPopupWindow(selectableCollection);
            var isTop = StateMachineItemsDesignerBase.GetDialogPositionRelativeToRightOfButton(d, sender as System.Windows.Controls.Button);
            var result = d.ShowDialog(this, isTop);
            if (result ?? false)
            {
                flags = d.GetCheckedList();
                // Writing the text fires textFlags_TextChanged, which stores the flags on the
                // selected entry.
                var flagsComma = String.Join(";", flags.Select(l => l.Key).ToArray()).TrimEnd(';');
                textFlags.Text = flagsComma;
            }
        }

        private void textFlags_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {
            // Keeps the selected entry's flags in sync with every keystroke and with text set from
            // code.
            ReportWithPrinterSettings selected = (ReportWithPrinterSettings)listSelectedItems.SelectedItem;
            if (selected != null)
                selected.Flags = textFlags.Text;
        }

        private void comboBoxPrinter_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            ReportWithPrinterSettings selected = (ReportWithPrinterSettings)listSelectedItems.SelectedItem;
            // Choosing the empty first combo entry stores an empty printer.
            if (selected != null)
                selected.Printer = comboBoxPrinter.SelectedItem.ToString();
        }

        private void listSelectedItems_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // Loads the chosen entry into the editors; setting SelectedItem and Text fires their
            // own change handlers, which write the same values back to the entry.
            var selected = (ReportWithPrinterSettings)listSelectedItems.SelectedItem;
            if (selected != null)
            {
                SetPrinterAndFlagsEnable(true);
                // A printer that the provider did not list is added to the combo, so it can still
                // be shown and selected.
                if (comboBoxPrinter.Items.IndexOf(selected.Printer) == -1)
                    comboBoxPrinter.Items.Add(selected.Printer);
                comboBoxPrinter.SelectedItem = selected.Printer;
                textFlags.Text = selected.Flags;
            }
            else
            {
                SetPrinterAndFlagsEnable(false);
            }
        }
        void SetPrinterAndFlagsEnable(bool enablePrinterAndFlags)
        {
            comboBoxPrinter.IsEnabled = enablePrinterAndFlags;
            textFlags.IsEnabled = enablePrinterAndFlags;
            btnSelectFlags.IsEnabled = enablePrinterAndFlags;
        }


        private void chkImmediate_CheckedChanged(object sender, EventArgs e)
        {
            // Value is read directly; the checkboxes are not expected to be in the indeterminate
            // state.
            this.immediate = chkImmediate.IsChecked.Value;
        }

        private void chkSign_CheckedChanged(object sender, EventArgs e)
        {
            this.sign = chkSign.IsChecked.Value;
        }

        private void chkSynchronous_CheckedChanged(object sender, EventArgs e)
        {
            this.synchronous = chkSynchronous.IsChecked.Value;
        }
    }
}
