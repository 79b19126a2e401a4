namespace garveLin.Net.Tools.WinWordInterop
{
    /// <summary>
    /// How a document is protected against changes.
    /// </summary>
    public enum WdProtectionType
    {
        wdNoProtection = -1,
        wdAllowOnlyRevisions = 0,
        wdAllowOnlyComments = 1,
        wdAllowOnlyFormFields = 2,
        wdAllowOnlyReading = 3,
    }
}
