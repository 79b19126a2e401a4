namespace garveLin.Net.Tools.Uniscribe.Core
{
    /// <summary>
    /// Opaque and Clipped may be combined, giving 0x6.
    /// </summary>
    public enum StringOutFlags : uint
    {
        None = 0u,
        Opaque = 0x00000002,    // opaque background with current text/background color
        Clipped = 0x00000004,   // clipped to rectangle given
    }
}
