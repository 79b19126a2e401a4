using System;

namespace OutputPro.Core.Exceptions
{
    /// <summary>
    /// This exception is supposed to indicate errors in an external processor (PDF Generator / Ghost Script or Printer).
    /// </summary>
    public class PrintException : Exception
    {
        /// <summary>
        /// Raised for failures in an external PDF generator or printer.
        /// </summary>
        public PrintException() : base()
        {
        }

        public PrintException(string message) : base(message)
        {
        }

        public PrintException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
