/*
 * An exception type offering the three usual Exception constructors, each passing its message and
 * inner exception straight to the base class.
 */
using System;

namespace OutputPro.Core.Exceptions
{
    public class NotFoundException : Exception
    {
        public NotFoundException() : base()
        {
        }

        public NotFoundException(string message) : base(message)
        {
        }

        public NotFoundException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
