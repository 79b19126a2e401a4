using System;
using System.Runtime.Serialization;

namespace GrapeCity.ActiveReports.Core.Export.Tiff.Section
{
    /// <summary>
    /// Represents an exception thrown when tiff export fails.
    /// </summary>
    [Serializable]
    public sealed class TiffExportException : Exception
    {
        /// <inheritdoc />
        public TiffExportException(string message, ErrorCodes errorCode) : base(message)
        {
            // The code is stored as its name in Data, which the base exception serializes;
            // ErrorCode parses that name back, so the key and format must not change.
            Data["ErrorCode"] = errorCode.ToString();
        }

        /// <inheritdoc />
        public TiffExportException(string message, Exception ex, ErrorCodes errorCode) : base(message, ex)
        {
            // Must use the same key and string form as the other constructor, or ErrorCode fails
            // to parse.
            Data["ErrorCode"] = errorCode.ToString();
        }

        /// <inheritdoc />
        protected TiffExportException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        /// <summary>
        /// Returns the error code of this exception.
        /// </summary>
        public ErrorCodes ErrorCode => (ErrorCodes)Enum.Parse(typeof(ErrorCodes), Data["ErrorCode"].ToString());

        /// <summary>
        /// Error codes representing different export exceptions that can occur.
        /// </summary>
        public enum ErrorCodes : byte
        {
            /// <summary>
            /// The image is too big to export.
            /// </summary>
            BigTiffExceptionMessage,
            /// <summary>
            /// Unable to create a bitmap.
            /// </summary>
            CreateBitmapExceptionMessage
        }
    }
}
