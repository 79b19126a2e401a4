Partial Class ucWinWord
    Inherits ucManagedControl

    Private WithEvents tsbtnEditCopy As ToolStripButton
    Private WithEvents tsbtnEditPaste As ToolStripButton
    Private WithEvents tsbtnEditClear As ToolStripButton
    Private WithEvents toolStripSeparator3 As ToolStripSeparator
    Private WithEvents tsbtnEditUndo As ToolStripButton
    Private WithEvents tsbtnEditRedo As ToolStripButton
    Private WithEvents tsbtnEditFind As ToolStripButton
    Private WithEvents menuItem28 As ToolStripSeparator
    Private WithEvents menuItem21 As ToolStripSeparator
    Private WithEvents menuItem24 As ToolStripSeparator
    Private WithEvents toolStripSeparator4 As ToolStripSeparator

    Private WithEvents tsbtnSwitchHeaderFooter As ToolStripButton
    Private WithEvents tsbtnGoToDefaultHeader As ToolStripButton
    Private WithEvents tsbtnNavigateFirstPageHeader As ToolStripButton

    Friend WithEvents ContextMenu_TextFrames As ContextMenuStrip
    Friend WithEvents ContextMenu_TextFrames_Cut As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_TextFrames_Copy As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_TextFrames_Paste As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_TextFrames_FormatTextFrame As clToolStripMenuItemWithVisibilityAwareness

    Friend WithEvents ContextMenu_Images As ContextMenuStrip
    Friend WithEvents ContextMenu_Images_Cut As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Images_Copy As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Images_Paste As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem2 As ToolStripSeparator
    Friend WithEvents ContextMenu_Images_FormatImage As clToolStripMenuItemWithVisibilityAwareness

    Friend WithEvents ContextMenu_Text As ContextMenuStrip
    Friend WithEvents ContextMenu_Text_Cut As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Text_Copy As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Text_Paste As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Text_Character As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Text_Paragraph As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Text_BulletsAndNumbering As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem1 As ToolStripSeparator
    Friend WithEvents ContextMenu_Text_InsertTable As clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ContextMenu_Text_TableProperties As clToolStripMenuItemWithVisibilityAwareness

    Friend WithEvents mnuInsert_Section As clToolStripMenuItemWithVisibilityAwareness

End Class
