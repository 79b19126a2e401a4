/*
 * Contract for user dialogs: three overloads for showing errors, a free-text input box, and a
 * combo-box choice from an untyped array, with answers returned as strings.
 */
using System;

namespace mimevel.interfaces
{
    public interface IMimevelUIServices
    {
        string AskComboBoxArray(string strTitle, string strMessage, object arr, string strDefault);
        void ShowError(string message);
        void ShowError(Exception ex, string message);
        void ShowError(Exception ex, string strReadableErrorMsg, bool bThrowExceptionInBatchMode);
        string InputBox(string strPrompt, string strTitle, string strDefaultValue);
    }
}
