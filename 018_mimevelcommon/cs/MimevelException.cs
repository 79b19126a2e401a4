using System;
using mimevel.common.csharp;

namespace mimevel.common.Exceptions
{
    /// <summary>
    /// The program's own exception: a plain message, or a coded error (MimevelError) whose message
    /// is its text in MimevelError.ReturnMessageLanguage.
    /// </summary>
    public class MimevelException : Exception
    {
        public MimevelError Error { get; }

        public MimevelException(string message) : this(message, (Exception)null)
        {
        }

        public MimevelException(string message, Exception innerException) : base(message, innerException)
        {
            Error = new MimevelError(null, message, message);
        }

        /// <summary>
        /// args fill the placeholders of both texts; a single Exception argument is the inner
        /// exception instead.
        /// </summary>
        public MimevelException(string code, string textDe, string textEn, params object[] args)
            : this(new MimevelError(code, textDe, textEn, InnerOf(args) == null ? args : null), InnerOf(args))
        {
        }

        private MimevelException(MimevelError error, Exception innerException) : base(error.getMessage(), innerException)
        {
            Error = error;
        }

        private static Exception InnerOf(object[] args)
        {
            return args != null && args.Length == 1 ? args[0] as Exception : null;
        }
    }
}
