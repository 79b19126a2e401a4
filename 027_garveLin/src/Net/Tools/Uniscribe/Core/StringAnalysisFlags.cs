namespace garveLin.Net.Tools.Uniscribe.Core
{
    /// <summary>
    /// Bit flags that can be OR-ed together; for example Glyphs | Fallback is 0xA0.
    /// </summary>
    public enum StringAnalysisFlags : uint
    {
        None = 0u,
        Break = 0x00000040,     /* Compute logattrs */
        Clip = 0x00000004,      /* Can call ScriptStringOut with SSA_CLIP */
        DZWG = 0x00000010,      /* Display glyphs for zero-width characters */
        Fallback = 0x00000020,  /* Request fallback to a font on the device */
        Fit = 0x00000008,       /* Can call ScriptStringOut with SSA_FIT */
        Glyphs = 0x00000080,    /* Convert to Glyphs */
        GCP = 0x00000200,       /* Use GetCharacterPlacement compatible display */
        HideHotKey = 0x00002000,/* Used with SSA_HOTKEY or SSA_HOTKEYONLY, */
                                /* locates, but underlines only first ampersand */
        HotKey = 0x00000400,    /* Underline first after ampersand (and hide ampersands) */
        /// <summary>
        /// 0x2400 includes the HotKey bit 0x400 as well as the HideHotKey bit 0x2000, so setting it
        /// also turns on HotKey.
        /// </summary>
        HotKeyOnly = 0x00002400,/* Used with SSA_HOTKEY, replaces every character with space */
                                /* except those after ampersands */
        Link = 0x00001000,      /* Apply 'UAX #34, Annex F' font-linking heuristic */
        Metafile = 0x00000800,  /* Can call ScriptStringOut with SSA_METAFILE, */
        Password = 0x00000001,  /* Arguments are to be treated as a password field (**) */
        RTL = 0x00000100,       /* Contains RTL characters */
        Tab = 0x00000002        /* Allow expansion of tabs (invisibly) during ScriptStringOut */
    }
}
