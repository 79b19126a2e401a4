namespace Veldevik.Editor.Common;

/// <summary>
/// Project form parameters that can vary:
/// full path to key form and other form parameters, such as
/// the open mode of the key form or read-only status.
/// </summary>
public class FormNodeData
{
    /// <summary>
    /// Initializes a new instance of the <see cref="FormNodeData"/> class.
    /// </summary>
    /// <param name="formId">Form ID.</param>
    /// <param name="fileName">File name of the key form.</param>
    /// <param name="openMode">Open mode of the key form.</param>
    /// <exclude/>
    public FormNodeData(string formId, string fileName, FormOpenMode openMode)
    {
        // These values are set only here. The private setters and the rest of the class never
        // change them, so they stay fixed for the life of the instance.
        FormId = formId;
        FileName = fileName;
        OpenMode = openMode;
    }

    /// <summary>
    /// Gets file of key form.
    /// </summary>
    public string FileName { get; private set; }

    /// <summary>
    /// Gets unique form ID of key form.
    /// </summary>
    public string FormId { get; private set; }

    /// <summary>
    /// Gets <see cref="FormOpenMode"/> for a key form.
    /// </summary>
    public FormOpenMode OpenMode { get; private set; }
}
