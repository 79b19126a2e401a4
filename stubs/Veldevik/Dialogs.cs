// Stand-in for the editor core's dialogs: find/replace and go-to-line, working on a SyntaxEdit.
using System;
using System.Drawing;
using System.Windows.Forms;
using Veldevik.Editor.TextSource;

namespace Veldevik.Editor.Dialogs
{
    public class SearchSettings
    {
        public SearchOptions SearchOptions { get; set; } = SearchOptions.EntireScope;
        public string SearchText { get; set; } = string.Empty;
        public string ReplaceWith { get; set; } = string.Empty;
    }

    /// <summary>Find and replace dialog; one instance can serve several editors and keeps its settings.</summary>
    public class SearchDialog : Form
    {
        private readonly TextBox findBox = new TextBox { Left = 90, Top = 12, Width = 220 };
        private readonly TextBox replaceBox = new TextBox { Left = 90, Top = 40, Width = 220 };
        private readonly CheckBox caseBox = new CheckBox { Text = "Match case", Left = 12, Top = 70, AutoSize = true };
        private readonly CheckBox wordBox = new CheckBox { Text = "Whole word", Left = 120, Top = 70, AutoSize = true };
        private readonly CheckBox regexBox = new CheckBox { Text = "Regular expression", Left = 220, Top = 70, AutoSize = true };
        private readonly Button findButton = new Button { Text = "Find Next", Left = 325, Top = 10, Width = 90 };
        private readonly Button replaceButton = new Button { Text = "Replace", Left = 325, Top = 38, Width = 90 };
        private readonly Button replaceAllButton = new Button { Text = "Replace All", Left = 325, Top = 66, Width = 90 };
        private readonly Label replaceLabel = new Label { Text = "Replace with:", Left = 12, Top = 43, AutoSize = true };
        private SyntaxEdit editor;

        public SearchDialog()
        {
            Text = "Find";
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ClientSize = new Size(425, 100);
            StartPosition = FormStartPosition.CenterParent;
            ShowInTaskbar = false;
            Controls.AddRange(new Control[] { new Label { Text = "Find what:", Left = 12, Top = 15, AutoSize = true }, findBox, replaceLabel, replaceBox, caseBox, wordBox, regexBox, findButton, replaceButton, replaceAllButton });
            AcceptButton = findButton;
            findButton.Click += (s, e) => FindNext();
            replaceButton.Click += (s, e) => ReplaceNext();
            replaceAllButton.Click += (s, e) =>
            {
                ReadSettings();
                int count = editor?.ReplaceAll(SearchSettings.SearchText, SearchSettings.ReplaceWith, SearchSettings.SearchOptions) ?? 0;
                MessageBox.Show(this, count + " occurrence(s) replaced.", Text);
            };
            FormClosing += (s, e) =>
            {
                if (e.CloseReason == CloseReason.UserClosing)
                {
                    e.Cancel = true;
                    Hide();
                }
            };
        }

        public SearchSettings SearchSettings { get; } = new SearchSettings();

        /// <summary>Shows the dialog for an editor: as find, or as replace.</summary>
        public DialogResult Execute(SyntaxEdit edit, bool modal = false, bool replace = false)
        {
            editor = edit;
            Text = replace ? "Replace" : "Find";
            replaceBox.Visible = replaceLabel.Visible = replaceButton.Visible = replaceAllButton.Visible = replace;
            var options = SearchSettings.SearchOptions;
            if ((options & (SearchOptions.FindSelectedText | SearchOptions.FindTextAtCursor)) != 0)
            {
                var text = edit.GetTextToSearchAtCursor();
                if (!string.IsNullOrEmpty(text)) SearchSettings.SearchText = text;
            }
            findBox.Text = SearchSettings.SearchText;
            replaceBox.Text = SearchSettings.ReplaceWith;
            caseBox.Checked = (options & SearchOptions.CaseSensitive) != 0;
            wordBox.Checked = (options & SearchOptions.WholeWordsOnly) != 0;
            regexBox.Checked = (options & SearchOptions.RegularExpressions) != 0;
            if (modal) return ShowDialog(edit);
            if (!Visible) Show(edit.FindForm());
            Activate();
            return DialogResult.OK;
        }

        private void ReadSettings()
        {
            SearchSettings.SearchText = findBox.Text;
            SearchSettings.ReplaceWith = replaceBox.Text;
            var o = SearchSettings.SearchOptions & ~(SearchOptions.CaseSensitive | SearchOptions.WholeWordsOnly | SearchOptions.RegularExpressions);
            if (caseBox.Checked) o |= SearchOptions.CaseSensitive;
            if (wordBox.Checked) o |= SearchOptions.WholeWordsOnly;
            if (regexBox.Checked) o |= SearchOptions.RegularExpressions;
            SearchSettings.SearchOptions = o;
        }

        public bool FindNext()
        {
            ReadSettings();
            if (editor == null || string.IsNullOrEmpty(SearchSettings.SearchText)) return false;
            bool found = editor.Find(SearchSettings.SearchText, SearchSettings.SearchOptions);
            if (!found) MessageBox.Show(this, "\"" + SearchSettings.SearchText + "\" was not found.", Text);
            return found;
        }

        private void ReplaceNext()
        {
            ReadSettings();
            if (editor == null) return;
            if (editor.Selection.SelectedText.Length > 0)
            {
                bool replace = (SearchSettings.SearchOptions & SearchOptions.PromptOnReplace) == 0
                    || MessageBox.Show(this, "Replace this occurrence?", Text, MessageBoxButtons.YesNo) == DialogResult.Yes;
                if (replace) editor.Selection.SelectedText = SearchSettings.ReplaceWith;
            }
            FindNext();
        }
    }
}

namespace Veldevik.Editor
{
    /// <summary>Asks for a line number (1-based on screen, 0-based in code).</summary>
    public static class GotoLineDialog
    {
        public static DialogResult Execute(SyntaxEdit edit, int lineCount, ref int line)
        {
            using (var form = new Form { Text = "Go To Line", FormBorderStyle = FormBorderStyle.FixedDialog, ClientSize = new Size(260, 80), StartPosition = FormStartPosition.CenterParent, MinimizeBox = false, MaximizeBox = false })
            {
                var number = new NumericUpDown { Left = 12, Top = 12, Width = 236, Minimum = 1, Maximum = Math.Max(1, lineCount), Value = Math.Max(1, Math.Min(lineCount, line + 1)) };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Left = 92, Top = 45 };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Left = 173, Top = 45 };
                form.Controls.AddRange(new Control[] { number, ok, cancel });
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                var result = form.ShowDialog(edit);
                if (result == DialogResult.OK) line = (int)number.Value - 1;
                return result;
            }
        }
    }
}
