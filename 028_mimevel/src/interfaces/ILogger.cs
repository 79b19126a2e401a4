/*
 * Contract for error logging by subsystem, with a plain message or with exception details.
 */
using System;

namespace mimevel.interfaces
{
    public interface ILogger
    {
        void LogError(string strSubSystem, string message);
        void LogException(string strSubSystem, string message);
        void LogException(string strSubSystem, string strDetails, Exception ex);
    }
}
