using System;

namespace Veldevik.Editor.Roslyn
{
    /// <summary>
    /// Represents the method that handles resolving a reference.
    /// </summary>
    public class ResolveReferenceEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ResolveReferenceEventArgs"/> class.
        /// </summary>
        /// <param name="reference">
        /// The fully qualified name of referenced assembly, for example: "System.Windows.Forms, 
        /// Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089".
        /// </param>
        public ResolveReferenceEventArgs(string reference)
        {
            // The handler is expected to set Handled and fill in AssemblyLocation or
            // AssemblyImage. The raising code decides which of the two it reads.
            Reference = reference;
        }

        /// <summary>
        /// Gets or sets a value indicating whether the event was handled.
        /// </summary>
        public bool Handled { get; set; }

        /// <summary>
        /// Gets the fully qualified name of referenced assembly, for example: 
        /// "System.Windows.Forms, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        /// <br />
        /// You need to set to the property <see cref="AssemblyLocation"/> or <see cref="AssemblyImage"/> value.
        /// </summary>
        public string Reference { get; set; }

        /// <summary>
        /// Gets or sets the path to the assembly where the application returns the result of the reference resolution.
        /// </summary>
        public string? AssemblyLocation { get; set; }

        /// <summary>
        /// Gets or sets the assembly where the application returns the result of the reference resolution.
        /// </summary>
        public byte[]? AssemblyImage { get; set; }
    }
}
