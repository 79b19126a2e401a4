Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public Class ucWinWord
    Inherits ucManagedControl

    Private WithEvents mnuFormat_DocumentBackgroundColor As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Insert As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Insert_Table As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Insert_ColumnToTheLeft As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Insert_ColumnToTheRight As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Insert_RowAbove As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Insert_RowBelow As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Delete As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Delete_Table As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Delete_Column As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Delete_Rows As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Split As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Split_Above As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Split_Below As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Select As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Select_Table As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Select_Row As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Select_Cell As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_GridLines As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuTable_Properties As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFile_New As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents mnuFile_Open As clToolStripMenuItemWithVisibilityAwareness

    Private WithEvents toolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents toolStrip1 As eAgentur.ucToolStrip
    Private WithEvents tsbtnFileNew As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbtnFileOpen As System.Windows.Forms.ToolStripButton
    Private WithEvents toolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents textControl As eAgentur.ucTXTextControl
    Private WithEvents tsbtnPrint As System.Windows.Forms.ToolStripButton
    Private WithEvents tsbtnPrintPreview As System.Windows.Forms.ToolStripButton
    Private WithEvents toolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Private WithEvents tsbtnEditCut As System.Windows.Forms.ToolStripButton


End Class
