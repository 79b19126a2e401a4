using System;

using Veldevik.Common;

namespace Veldevik.Editor.Common;

/// <summary>
/// Provides data for the various click events raised by <see cref="FindResults"/> instance.
/// </summary>
public class FindResultClickEventArgs : EventArgs
{
    /// <summary>
    /// Gets or sets value range.
    /// </summary>
    public IFileRange? FileRange { get; set; }
}
