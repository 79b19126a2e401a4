using Microsoft.CodeAnalysis.Options;
using System;

namespace Veldevik.Syntax.Parsers.Roslyn;

/// <summary>
/// Provides a data for FormattingOptionsInitialized event.
/// </summary>
public class FormattingOptionsEventArgs : EventArgs
{
    /// <summary>
    /// Initializes a new instance of the <see cref="FormattingOptionsEventArgs"/> class.
    /// </summary>
    /// <param name="options">The option set.</param>
    public FormattingOptionsEventArgs(OptionSet options)
    {
        // The option set is stored as given; handlers may replace it through the setter.
        Options = options;
    }

    /// <summary>
    /// Gets or sets the formatting options.
    /// </summary>
    public OptionSet Options { get; set; }
}
