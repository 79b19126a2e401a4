namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Reflects the text edit status.
    /// </summary>
    public class ScriptCodeEditStatus
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ScriptCodeEditStatus"/> class.
        /// </summary>
        /// <param name="position">Position of caret in formatted for display </param>
        /// <param name="modified">Flag if text was modified in formatted for display</param>
        /// <param name="overwrite">Flag if overwrite mode is engaged in formatted for display</param>
        public ScriptCodeEditStatus(string position, string modified, string overwrite)
        {
            // Each value is ready for display. Modified and Overwrite are empty strings when their
            // state is off, and Modified holds the read-only text instead when the source is
            // read-only.
            Position = position;
            Modified = modified;
            Overwrite = overwrite;
        }

        /// <summary>
        /// Gets position of caret in formatted for display.
        /// </summary>
        /// <value>
        /// Caret position.
        /// </value>
        public string Position { get; }

        /// <summary>
        /// Gets flag if text was modified in formatted form for display.
        /// </summary>
        /// <value>
        /// Text modification flag.
        /// </value>
        public string Modified { get; }

        /// <summary>
        /// Gets flag if overwrite mode is engaged in formatted form for display.
        /// </summary>
        /// <value>
        /// Text overwrite mode flag.
        /// </value>
        public string Overwrite { get; }
    }
}
