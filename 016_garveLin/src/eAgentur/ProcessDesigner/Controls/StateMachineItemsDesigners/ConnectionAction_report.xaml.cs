/*
 * Editor panel for a report action on a connection. Its parameter text has leading flag prefixes
 * ("immediate,", "sign,", "synchronous,") followed by comma-separated report entries. Within each
 * entry, the report ID comes before the first ';'. The multi-select button parses that text, opens
 * a popup listing every report from the list provider next to the configured ones, and writes the
 * result to the connection's StateMachineActionParameter. The edit button opens the first
 * configured report, and a translation button also delegates to the base class.
 */
namespace eAgentur.ProcessDesigner.Controls.StateMachineItemsDesigners
{
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.Windows;
    using garveLin.ProcessDesigner.Controls.StateMachineItemsDesigners;
    using mimevel.common.csharp;

    public partial class ConnectionAction_report : StateMachineActionItemsDesignerBase
    {
        public ConnectionAction_report()
        {
            this.DataContext = this;
            InitializeComponent();
        }

        protected override void UpdateUI()
        {
            base.UpdateUI();
        }

        private void buttonReportId_Multiselect_Click(object sender, RoutedEventArgs e)
        {
            IEnumerable<Pair<string, string>> possibleReports = this._listProvider.ProvideListFor("90").Select(x => new Pair<string, string>(x.Key, x.Value));

            bool IsImmediate = false;
            bool IsSign = false;
            bool IsSynchronous = false;

            string s = this.textBox_ReportIds.Text;

            // Strips flag prefixes in any order and repeats while one remains. For example,
            // "sign,immediate,R1;x,R2" loses "sign," on the first pass and "immediate," on the
            // second, leaving "R1;x,R2" and setting IsSign and IsImmediate.
            while (s.StartsWith("immediate,") || s.StartsWith("sign,") || s.StartsWith("synchronous,"))
            {
                if (s.StartsWith("immediate,"))
                {
                    IsImmediate = true;
                    s = s.Substring("immediate,".Length);
                }

                if (s.StartsWith("sign,"))
                {
                    IsSign = true;
                    s = s.Substring("sign,".Length);
                }

                if (s.StartsWith("synchronous,"))
                {
                    IsSynchronous = true;
                    s = s.Substring("synchronous,".Length);
                }
            }

            var wnt = s.Split(',');

            // checklist holds every available report as a choice, and _listTypes holds the
            // currently configured entries. The popup receives both, and whatever it leaves in
            // _listTypes is what gets saved.
            var checklist = new List<SelectMultipleReportsAndPrinterWithTrayPopupWindow.ReportWithPrinterSettings>(possibleReports.Count());
            ObservableCollection<SelectMultipleReportsAndPrinterWithTrayPopupWindow.ReportWithPrinterSettings> _listTypes
                = new ObservableCollection<SelectMultipleReportsAndPrinterWithTrayPopupWindow.ReportWithPrinterSettings>();

            foreach (var t in possibleReports)
            {
                checklist.Add(new SelectMultipleReportsAndPrinterWithTrayPopupWindow.ReportWithPrinterSettings()
                {
                    Name = t.Value,
                    reportIdAndName = t
                });
            }

            foreach (var wntReport in wnt)
            {
                // The ID is the trimmed text before the first ';'. Empty entries are skipped, so
                // empty text yields an empty _listTypes.
                string reportId = wntReport.Split(';')[0].Trim();
                if (!string.IsNullOrEmpty(reportId))
                {
                    Pair<string, string> reportIdAndName = checklist.Where(a => a.reportIdAndName.Key == reportId).Select(a => a.reportIdAndName).FirstOrDefault();
                    // An ID that is not among the provider's reports is kept with an error-marked
                    // name rather than dropped, so it still shows in the popup.
                    if (reportIdAndName == null) // ReportID nicht vorhanden
                        reportIdAndName = new Pair<string, string>(reportId, "**Fehler! " + reportId + " nicht vorhanden");

                    // The displayed name is built by ArrayTools.JoinNotEmpty from the report name
                    // and the entry's ';'-separated parts.
                    _listTypes.Add(new SelectMultipleReportsAndPrinterWithTrayPopupWindow.ReportWithPrinterSettings()
                    {
                        Name = mimevel.common.csharp.ArrayTools.JoinNotEmpty(";", new string[] { reportIdAndName.Value, mimevel.common.csharp.ArrayTools.JoinNotEmpty(";", 1, wntReport.Split(';')) }),
                        reportIdAndName = reportIdAndName,
                    });
                }
            }

            var popup = new SelectMultipleReportsAndPrinterWithTrayPopupWindow(IsImmediate, IsSign, IsSynchronous, checklist, _listTypes, this._listProvider);

            Point pos = StateMachineItemsDesignerBase.GetDialogPositionRelativeToRightOfButton(popup, sender as System.Windows.Controls.Button);
            var result = popup.ShowDialog(this, pos);
            if (result.HasValue && result.Value)
            {
                // Flags are written in the fixed order immediate, sign, synchronous, so
                // "sign,immediate," comes back as "immediate,sign,". Each entry is then serialized
                // by GetIdWithFlags.
                string id = "";
                if (popup.IsImmediate)
                {
                    id += "immediate,";
                }
                if (popup.IsSign)
                {
                    id += "sign,";
                }
                if (popup.IsSynchronous)
                {
                    id += "synchronous,";
                }

                id += string.Join(",", _listTypes.Select(l => l.GetIdWithFlags()));
                this.DesignedConnection.StateMachineActionParameter = id;
            }
        }

        private void buttonEditReport_Click(object sender, RoutedEventArgs e)
        {
            string s = this.textBox_ReportIds.Text;

            // Removes the flag prefixes the same way as the multi-select handler, but without
            // recording them.
            while (s.StartsWith("immediate,") || s.StartsWith("sign,") || s.StartsWith("synchronous,"))
            {
                if (s.StartsWith("immediate,"))
                    s = s.Substring("immediate,".Length);
                if (s.StartsWith("sign,"))
                    s = s.Substring("sign,".Length);
                if (s.StartsWith("synchronous,"))
                    s = s.Substring("synchronous,".Length);
            }

            string[] wnt = s.Split(',');
            // Only the first entry's report is opened; an empty ID opens nothing.
            if (wnt.Length > 0)
            {
                string reportId = wnt[0].Split(';')[0].Trim();
                if (!string.IsNullOrEmpty(reportId))
                {
                    this.EditReport(sender, reportId);
                }
            }
        }

        private void buttonEditTranslation_Click(object sender, RoutedEventArgs e)
        {
            this.EditTranslation(sender, this.DesignedConnection);
        }
    }
}
