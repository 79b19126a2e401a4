/*
 * Contract for main-application services, one of which shows an exception with a readable message.
 */
using System;

namespace mimevel.interfaces
{
    public interface IMainAppServices
    {
        string _T(string key, string defaultText);
        void ShowError(Exception ex, string strReadableErrorMsg, bool bThrowExceptionInBatchMode);
    }
}
