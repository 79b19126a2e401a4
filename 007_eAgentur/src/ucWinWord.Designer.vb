Partial Class ucWinWord
    Inherits ucManagedControl

    Private WithEvents mnuView_Zoom_100 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuView_Zoom_150 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuView_Zoom_200 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuView_Zoom_300 As eAgentur.clToolStripMenuItemWithVisibilityAwareness

    Private WithEvents mnuInsert As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuInsert_File As eAgentur.clToolStripMenuItemWithVisibilityAwareness

    Private WithEvents menuItem3 As ToolStripSeparator
    Private WithEvents mnuInsert_Image As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuInsert_TextFrame As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents menuItem11 As ToolStripSeparator
    Private WithEvents mnuInsert_Hyperlink As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuInsert_Target As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents menuItem17 As ToolStripSeparator

    Private WithEvents mnuFormat As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Character As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Paragraph As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Tabs As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_Attributes As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_IncreaseLevel As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_DecreaseLevel As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_ArabicNumbers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_CapitalLetters As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_Letters As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_RomanNumbers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_SmallRomanNumbers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_BulletsAndNumbering_Bullets As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Styles As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_Image As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_TextFrame As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_TextFrameMarkerLines As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents menuItem20 As ToolStripSeparator
    Private WithEvents mnuFormat_TextColor As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFormat_TextbackgroundColor As eAgentur.clToolStripMenuItemWithVisibilityAwareness
End Class
