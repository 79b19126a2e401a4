namespace mimevel.apiclient.mimevelLive.backoffice.api.v1.system.script.validate.post;

/// <summary>
/// Errors starts empty rather than null, so it can be enumerated even when the reply leaves it out.
/// </summary>
public class Response
{
    public bool Valid { get; set; }
    public List<ErrorInformation> Errors { get; set; } = new();
}


/// <summary>
/// Represents information about a single error.
/// </summary>

public class ErrorInformation
{
    /// <summary>
    /// The error description.
    /// </summary>
    public string? Message { get; set; }

    /// <summary>
    /// The line in the source file where the error occurred.
    /// </summary>
    public int Line { get; set; }

    /// <summary>
    /// Text of the source line that failed, when the server supplies it.
    /// </summary>
    public string? CodeLine { get; set; }

    /// <summary>
    /// The column in the source file where the error occurred.
    /// </summary>
    public int Column { get; set; }

    /// <summary>
    /// The file name (e.g. program.cs) in which the error occurred.
    /// </summary>
    public string? Filename { get; set; }

    /// <summary>
    /// The error number, for example, 246.
    /// </summary>
    public int ErrorNumber { get; set; }
}
