using System;

namespace OutputPro.Core.Exceptions
{
    /// <summary>
    /// This exception is supposed to indicate skipping the current document to continue with the next document
    /// </summary>
    public class SkipDocumentException : Exception
	{
		/// <summary>
		/// Caught by the processing loop to move on to the next document.
		/// </summary>
		public SkipDocumentException() : base() { }

		public SkipDocumentException(string message) : base(message) { }

		public SkipDocumentException(string message, Exception innerException) : base(message, innerException) { }
	}
}
