' Declares the controls of a user control that hosts a TX Text Control editor, with its menus,
' rulers, status bar, a field toolbar and a spell checker, and adds two behaviours around document
' fields. When the left mouse button is released on the editor, the code looks up the field at the
' input position and raises FieldClicked with that field, so a host can react to clicks on fields.
' A host that saves the document itself calls BeforeSave first. BeforeSave turns off the
' show-all-fields toggle and has the file handler prepare the export. The public FileHandler must
' be assigned before BeforeSave runs.
Imports TXTextControl

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ucWinWord
    Inherits eAgentur.ucManagedControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private toolStripContainer1 As System.Windows.Forms.ToolStripContainer
    ''' <summary>
    ''' Declaring the menu items WithEvents lets methods of this class bind to their events with
    ''' Handles clauses.
    ''' </summary>
    Friend WithEvents menuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuFile_SaveAs As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuFile_Export As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuFile_PageSetup As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuFile_PrintPreview As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuFile_Print As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_Undo As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_Redo As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit_Cut As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_Copy As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_Paste As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit_Delete As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_SelectAll As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit_Find As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_Replace As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit_Hyperlink As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_Target As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_Normal As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_PageLayout As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuView_HeadersAndFooters As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuView_ButtonBar As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_StatusBar As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_HorizontalRuler As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_VerticalRuler As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents menuItem19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuView_Zoom As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_Zoom_25 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_Zoom_50 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuView_Zoom_75 As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Private statusBar1 As TXTextControl.StatusBar
    Private rulerBar2 As TXTextControl.RulerBar
    Private rulerBar1 As TXTextControl.RulerBar
    Private ColorDialog1 As System.Windows.Forms.ColorDialog
    Friend WithEvents mnuFormat_HeadersAndFooters As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuFormat_DocumentTargetMarkers As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuInsert_Field As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents mnuEdit_FieldProperties As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so a handler can touch the menus and
    ''' toolbar directly without marshalling.
    ''' </summary>
    Friend WithEvents toolBarUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents fieldContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmdRemoveField As eAgentur.clToolStripMenuItemWithVisibilityAwareness
    Friend WithEvents ToolStrip2 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnShowAllFields As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' The spell check, hyphenation, page number and barcode items are plain ToolStripMenuItem
    ''' instances, not the custom menu item type used by the menus above.
    ''' </summary>
    Friend WithEvents mnuSpellCheckCheckSpelling As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpellCheck_Language As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSpellCheck_Options As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SilbentrennungAktiviertToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeitennummerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SeitenzahlToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BarcodeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' Handler for TXTextControl
    ''' </summary>
    ''' <remarks></remarks>
    Public FileHandler As clWordFileHandler

    Private m_ActiveHeaderFooter As HeaderFooter
    ''' <summary>
    ''' The spell checker is Friend rather than Private, so other code in the same assembly can
    ''' reach it. It is not WithEvents, so no Handles clause can bind to it.
    ''' </summary>
    Friend TxSpellChecker1 As TXTextControl.Proofing.TXSpellChecker

    ''' <summary>
    ''' Raised when a left click puts the input position on a field. RaiseEvent on it does nothing
    ''' when no handler is attached.
    ''' </summary>
    Public Event FieldClicked As FieldClickedEventHandler

    Private Sub textControl_MouseUp(sender As Object, e As MouseEventArgs) Handles textControl.MouseUp
        ' GetItem with no arguments returns the application field at the current input position,
        ' or Nothing. The lookup runs on every mouse-up, whatever the button.
        Dim oField As TXTextControl.TextField = textControl.ApplicationFields.GetItem()
        ' An event is raised only for a left click with a field present. A right click on a field,
        ' or a left click on plain text, raises nothing.
        If e.Button = MouseButtons.Left AndAlso oField IsNot Nothing Then RaiseEvent FieldClicked(oField)
    End Sub

    ''' <summary>
    ''' Called by a host before it saves the document itself: the fields show their text again, as
    ''' before a save from the menu.
    ''' </summary>
    Public Sub BeforeSave()
        ' The toggle is cleared before the export preparation so that the button does not stay on
        ' while the fields show their text again.
        btnShowAllFields.Checked = False
        ' FileHandler is a public field, and if it has not been assigned, this call throws a
        ' NullReferenceException.
        FileHandler.PrepareExport(False)
    End Sub

    ''' <summary>
    ''' The field starts as Nothing until it is assigned, so any code that uses it must allow for
    ''' that.
    ''' </summary>
    Private moSilbentrennungUpdateLock As mdTools.clAutoLock

End Class
