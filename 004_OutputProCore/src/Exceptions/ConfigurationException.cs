using System;

namespace OutputPro.Core.Exceptions
{
    /// <summary>
    /// This exception is supposed to indicate errors in the *configuration* or *structure* of outputPRO.
    /// </summary>
    public class ConfigurationException : Exception
	{
		/// <summary>
		/// Signals an error in configuration or structure, not in data.
		/// </summary>
		public ConfigurationException() : base()
		{
		}

		public ConfigurationException(string message) : base(message)
		{
		}

		public ConfigurationException(string message, Exception innerException) : base(message, innerException)
		{
		}
	}
}
