using System;

namespace OutputPro.Core.Exceptions
{
    /// <summary>
    /// This exception is supposed to indicate skipping the current container to continue with the next container
    /// </summary>
    public class SkipContainerException : Exception
	{
		/// <summary>
		/// Caught by the processing loop to move on to the next container.
		/// </summary>
		public SkipContainerException() : base() { }

		public SkipContainerException(string message) : base(message) { }

		public SkipContainerException(string message, Exception innerException) : base(message, innerException) { }
	}
}
