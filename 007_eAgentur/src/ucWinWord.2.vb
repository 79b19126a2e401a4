' Hosts a TX Text Control editor inside a managed user control and connects its button bar,
' rulers, status bar, spell checker and a clWordFileHandler that performs the file operations.
' Menus refresh their Enabled and Checked states when they drop down, by asking the text control
' for the table, image or text frame at the current position. Click handlers then open the
' control's own dialogs or change tables, and most of them finish with RaiseChanged(Me, "90"). The
' constructor must create FileHandler before Load runs, because Load calls FileNew and then resets
' FileHandler.IsDirty.
Imports TXTextControl
Imports System.Windows.Forms
Imports System.ComponentModel
Imports mimevel
Imports mimevel.InApp
Imports System.Globalization
Imports ucTest = eAgentur.ucMedikamentenVerwaltung2
Imports System.Diagnostics.CodeAnalysis

Partial Public Class ucWinWord
    Inherits eAgentur.ucManagedControl

    Private WithEvents tsbtnRemoveHeaderFoooter As System.Windows.Forms.ToolStripButton
    Private WithEvents mnuView_Toolbar As clToolStripMenuItemWithVisibilityAwareness
    Private WithEvents buttonBar1 As TXTextControl.ButtonBar
    Private WithEvents mnuFormat_Columns As clToolStripMenuItemWithVisibilityAwareness
    ''' <summary>
    ''' Spell-check menu item; the constructor disables it when the spell checker cannot be set up.
    ''' </summary>
    Private WithEvents mnuSpellCheck As ToolStripMenuItem

    Public Sub New()
        ' All construction happens inside this Using block. The object returned by
        ' BeginDummyPrinter is disposed only after Initialized has been set.
        Using mdReport.clDefaultPrinterManager.BeginDummyPrinter()
            ' Runs before InitializeComponent. If this call throws, construction stops before any
            ' child control exists.
            clWordFileHandler.CheckTextControlDependencies()
            ' This call is required by the component designer.
            Me.InitializeComponent()
            ' Add any initialization after the InitializeComponent() call.
            textControl.ButtonBar = buttonBar1
            ' The bar fields are created by InitializeComponent, so they can only be attached to
            ' textControl after that call.
            textControl.RulerBar = Me.rulerBar1
            textControl.VerticalRulerBar = Me.rulerBar2
            textControl.StatusBar = Me.statusBar1

            ' A failure while setting up spell checking is logged and only disables mnuSpellCheck.
            ' The editor is still built without spell checking.
            Try
                TxSpellChecker1 = New TXTextControl.Proofing.TXSpellChecker
                ' Limits language detection to German and English.
                TxSpellChecker1.DetectableLanguageScopes = New CultureInfo() {New CultureInfo("de"), New CultureInfo("en")}
                textControl.SpellChecker = TxSpellChecker1
                textControl.IsSpellCheckingEnabled = True
            Catch ex As Exception
                mdLogger.LogException("ucWinWord", ex)
                Me.mnuSpellCheck.Enabled = False
            End Try


            ' FileHandler reaches the editor only through this wrapper. Initialized is set last,
            ' so it is True only when every earlier step has succeeded.
            FileHandler = New clWordFileHandler(New clWordFileHandler.TxTextControlWrapper(textControl))
            Initialized = True
        End Using
    End Sub


    ''' <summary>
    ''' Starts with a new document and clears the dirty flag, so the empty starting document does
    ''' not count as an unsaved change.
    ''' </summary>
    Private Sub ucWinWord_Load(sender As Object, e As EventArgs) Handles Me.Load
        FileNew()
        FileHandler.IsDirty = False
    End Sub

	''' <summary>
	''' Starts at True to match the DefaultValue attribute, so the designer writes the property only
	''' when it is False.
	''' </summary>
	Private mShowFileAndPrintItems As Boolean = True
	<DefaultValue(True)>
	Public Property ShowFileAndPrintItems As Boolean
		Get
			Return (mShowFileAndPrintItems)
		End Get
		Set(value As Boolean)
			' The set only acts on a real change. While the value stays True, the items keep the
			' visibility they got from the designer.
			If mShowFileAndPrintItems <> value Then
				' Only these items follow the setting. mnuFile_New and the save and export items
				' are not in the list.
				Dim items() As ToolStripItem = New ToolStripItem() {tsbtnFileNew, tsbtnFileOpen, tsbtnPrint, tsbtnPrintPreview,
				mnuFile_Open, mnuFile_PageSetup,
				mnuFile_Print, mnuFile_PrintPreview,
				mnuFile_SaveAs}
				mShowFileAndPrintItems = value
				For Each ttsi In items
					ttsi.Visible = value
				Next
			End If
		End Set
	End Property
	''' <summary>
	''' CanCopy, CanPaste, CanUndo and CanRedo each pass the text control's current state straight
	''' through.
	''' </summary>
	Public ReadOnly Property CanCopy() As Boolean
		Get
			Return TextControl.CanCopy
		End Get
	End Property

	Public ReadOnly Property CanPaste() As Boolean
		Get
			Return TextControl.CanPaste
		End Get
	End Property

	Public ReadOnly Property CanUndo() As Boolean
		Get
			Return TextControl.CanUndo
		End Get
	End Property

	Public ReadOnly Property CanRedo() As Boolean
		Get
			Return TextControl.CanRedo
		End Get
	End Property

	Public WriteOnly Property LoadFileOnCreate() As Boolean
		Set(value As Boolean)
			' Only stores the value. Nothing in this part of the class reads m_LoadFileOnCreate.
			Me.m_LoadFileOnCreate = value
		End Set
	End Property

	Private m_LoadFileOnCreate As Boolean = False

	Private Sub mnuFile_Open_Click(sender As System.Object, e As System.EventArgs) Handles mnuFile_Open.Click
		FileOpen()
	End Sub

	Private Sub mnuFile_New_Click(sender As System.Object, e As System.EventArgs) Handles mnuFile_New.Click
		FileNew()
	End Sub

	Private Sub mnuFile_Save_Click(sender As System.Object, e As System.EventArgs)
		FileSave()
	End Sub

	Private Sub mnuFile_SaveAs_Click(sender As System.Object, e As System.EventArgs)
		Try
			' PrepareExport(True) runs before the save dialog, as it does before Export below.
			FileHandler.PrepareExport(True)
            FileHandler.FileSaveAsDialog()
            ' The caption changes only when the handler reports a non-empty document file name.
            ' Any exception is shown through ShowError instead of being passed on.
            If FileHandler.DocumentFileName <> "" Then Me.Text = FileHandler.DocumentFileName
        Catch ex As Exception
			mdTools.ShowError(ex, Nothing, True)
		End Try
	End Sub

	Private Sub mnuFile_Export_Click(sender As System.Object, e As System.EventArgs)
		Try
			FileHandler.PrepareExport(True)
			FileHandler.Export()
		Catch ex As Exception
			mdTools.ShowError(ex, Nothing, True)
		End Try
	End Sub

	Private Sub mnuFile_PageSetup_Click(sender As System.Object, e As System.EventArgs)
		TextControl.SectionFormatDialog(0)
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFile_PrintPreview_Click(sender As System.Object, e As System.EventArgs)
		PrintPreview()
	End Sub

	Private Sub mnuFile_Print_Click(sender As System.Object, e As System.EventArgs)
		Print()
	End Sub

	''' <summary>
	''' Table Properties is enabled only when GetItem finds a table at the current position, and
	''' Split also needs t.CanSplit. The GridLines check mark mirrors the control-wide setting.
	''' </summary>
	Private Sub mnuTable_Popup(sender As System.Object, e As System.EventArgs) Handles mnuTable.DropDownOpening
		Dim t As Table = textControl.Tables.GetItem

		mnuTable_Properties.Enabled = (t IsNot Nothing)
		mnuTable_GridLines.Checked = textControl.Tables.GridLines
		If (t IsNot Nothing) Then
			mnuTable_Split.Enabled = t.CanSplit
		Else
			mnuTable_Split.Enabled = False
		End If
	End Sub

	''' <summary>
	''' Insert Table follows Tables.CanAdd even outside a table. The row and column items need a
	''' table, and then follow Columns.CanAdd or Rows.CanAdd.
	''' </summary>
	Private Sub mnuTable_Insert_Popup(sender As System.Object, e As System.EventArgs) Handles mnuTable_Insert.DropDownOpening
		mnuTable_Insert_Table.Enabled = TextControl.Tables.CanAdd
		Dim t As Table = TextControl.Tables.GetItem

		If t Is Nothing Then
			mnuTable_Insert_ColumnToTheLeft.Enabled = False
			mnuTable_Insert_ColumnToTheRight.Enabled = False
			mnuTable_Insert_RowAbove.Enabled = False
			mnuTable_Insert_RowBelow.Enabled = False
		Else
			mnuTable_Insert_ColumnToTheLeft.Enabled = t.Columns.CanAdd
			mnuTable_Insert_ColumnToTheRight.Enabled = t.Columns.CanAdd
			mnuTable_Insert_RowAbove.Enabled = t.Rows.CanAdd
			mnuTable_Insert_RowBelow.Enabled = t.Rows.CanAdd
		End If
	End Sub

	Private Sub mnuTable_Insert_Table_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Insert_Table.Click
		With New frmWordInsertTable
			.tx = TextControl
			.ShowDialog()
		End With
		RaiseChanged(Me, "90")
	End Sub

	''' <summary>
	''' Uses GetItem without a Nothing check and relies on the popup above having disabled this item
	''' when there is no table at the current position.
	''' </summary>
	Private Sub mnuTable_Insert_ColumnToTheLeft_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Insert_ColumnToTheLeft.Click
		Dim t As TXTextControl.Table = textControl.Tables.GetItem()
		t.Columns.Add(TXTextControl.TableAddPosition.Before)
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Insert_ColumnToTheRight_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Insert_ColumnToTheRight.Click
		Dim t As TXTextControl.Table = textControl.Tables.GetItem()
		t.Columns.Add(TXTextControl.TableAddPosition.After)
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Insert_RowAbove_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Insert_RowAbove.Click
		Dim t As TXTextControl.Table = textControl.Tables.GetItem()
		' The second argument adds exactly one row.
		t.Rows.Add(TXTextControl.TableAddPosition.Before, 1)
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Insert_RowBelow_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Insert_RowBelow.Click
		Dim t As TXTextControl.Table = textControl.Tables.GetItem()
		t.Rows.Add(TXTextControl.TableAddPosition.After, 1)
		RaiseChanged(Me, "90")
	End Sub

	''' <summary>
	''' Deleting the whole table and deleting a column both follow Columns.CanRemove. Deleting rows
	''' follows Rows.CanRemove.
	''' </summary>
	Private Sub mnuTable_Delete_Popup(sender As System.Object, e As System.EventArgs) Handles mnuTable_Delete.DropDownOpening
		Dim t As Table = textControl.Tables.GetItem
		If (t Is Nothing) Then
			mnuTable_Delete_Table.Enabled = False
			mnuTable_Delete_Column.Enabled = False
			mnuTable_Delete_Rows.Enabled = False
		Else
			mnuTable_Delete_Table.Enabled = t.Columns.CanRemove
			mnuTable_Delete_Column.Enabled = t.Columns.CanRemove
			mnuTable_Delete_Rows.Enabled = t.Rows.CanRemove
		End If
	End Sub

	Private Sub mnuTable_Delete_Table_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Delete_Table.Click
		textControl.Tables.Remove()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Delete_Column_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Delete_Column.Click
		' Like the other delete, split and select handlers, this calls GetItem() directly. The
		' matching popup is what prevents a call when there is no table.
		textControl.Tables.GetItem().Columns.Remove()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Delete_Rows_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Delete_Rows.Click
		textControl.Tables.GetItem().Rows.Remove()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Split_Above_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Split_Above.Click
		textControl.Tables.GetItem().Split(TXTextControl.TableAddPosition.Before)
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Split_Below_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Split_Below.Click
		textControl.Tables.GetItem().Split(TXTextControl.TableAddPosition.After)
		RaiseChanged(Me, "90")
	End Sub

	''' <summary>
	''' tr and tc start as Nothing and are looked up only inside a table. Outside a table, all three
	''' select items are therefore disabled.
	''' </summary>
	Private Sub mnuTable_Select_Popup(sender As System.Object, e As System.EventArgs) Handles mnuTable_Select.DropDownOpening
		Dim t As Table = Nothing
		Dim tr As TableRow = Nothing
		Dim tc As TableCell = Nothing

		t = textControl.Tables.GetItem
		If (t IsNot Nothing) Then
			tr = t.Rows.GetItem()
			tc = t.Cells.GetItem()
		End If
		mnuTable_Select_Table.Enabled = (t IsNot Nothing)
		mnuTable_Select_Row.Enabled = (tr IsNot Nothing)
		mnuTable_Select_Cell.Enabled = (tc IsNot Nothing)
	End Sub

	Private Sub mnuTable_Select_Table_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Select_Table.Click
		textControl.Tables.GetItem().Select()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Select_Row_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Select_Row.Click
		textControl.Tables.GetItem().Rows.GetItem().Select()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Select_Cell_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Select_Cell.Click
		textControl.Tables.GetItem().Cells.GetItem().Select()
		RaiseChanged(Me, "90")
	End Sub

	''' <summary>
	''' Flips the control-wide grid line display. The next time the Table menu opens, it reads the
	''' new value back into the check mark.
	''' </summary>
	Private Sub mnuTable_GridLines_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_GridLines.Click
		textControl.Tables.GridLines = Not textControl.Tables.GridLines
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuTable_Properties_Click(sender As System.Object, e As System.EventArgs) Handles mnuTable_Properties.Click
		textControl.TableFormatDialog()
		RaiseChanged(Me, "90")
	End Sub

	''' <summary>
	''' The image and text frame items need an item at the current position. The two marker check
	''' marks mirror the control's current flags.
	''' </summary>
	Private Sub mnuFormat_Popup(sender As System.Object, e As System.EventArgs) Handles mnuFormat.DropDownOpening
		mnuFormat_Image.Enabled = (textControl.Images.GetItem() IsNot Nothing)
		mnuFormat_TextFrame.Enabled = (textControl.TextFrames.GetItem() IsNot Nothing)
		mnuFormat_TextFrameMarkerLines.Checked = textControl.TextFrameMarkerLines
		mnuFormat_DocumentTargetMarkers.Checked = textControl.DocumentTargetMarkers
	End Sub

	Private Sub mnuFormat_Character_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_Character.Click
		textControl.FontDialog()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_Paragraph_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_Paragraph.Click
		textControl.ParagraphFormatDialog()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_Tabs_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_Tabs.Click
		textControl.TabDialog()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_Styles_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_Styles.Click
		textControl.FormattingStylesDialog()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_Image_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_Image.Click
		textControl.ImageAttributesDialog()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_TextFrame_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_TextFrame.Click
		textControl.TextFrameAttributesDialog()
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_TextFrameMarkerLines_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_TextFrameMarkerLines.Click
		textControl.TextFrameMarkerLines = Not textControl.TextFrameMarkerLines
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_DocumentTargetMarkers_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_DocumentTargetMarkers.Click
		' Unlike the other toggles, this one updates its own check mark right away and does not
		' call RaiseChanged.
		textControl.DocumentTargetMarkers = Not textControl.DocumentTargetMarkers
		mnuFormat_DocumentTargetMarkers.Checked = textControl.DocumentTargetMarkers
	End Sub

	Private Sub mnuFormat_TextColor_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_TextColor.Click
		' ColorDialog1 is shared by the three colour handlers. Each time it opens, it starts with
		' the colour that was last applied.
		ColorDialog1.ShowDialog()
		textControl.Selection.ForeColor = ColorDialog1.Color
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_TextbackgroundColor_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_TextbackgroundColor.Click
		ColorDialog1.ShowDialog()
		textControl.Selection.TextBackColor = ColorDialog1.Color
		RaiseChanged(Me, "90")
	End Sub

	Private Sub mnuFormat_DocumentBackgroundColor_Click(sender As System.Object, e As System.EventArgs) Handles mnuFormat_DocumentBackgroundColor.Click
		ColorDialog1.ShowDialog()
		textControl.BackColor = ColorDialog1.Color
		RaiseChanged(Me, "90")
	End Sub
	Private Sub mnuFormat_BulletsAndNumbering_Popup(sender As System.Object, e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering.DropDownOpening
		' The level items are enabled only inside a list. Increase needs a level below 10 and
		' decrease a level above 1. For example, level 1 enables only increase, level 10 enables
		' only decrease, and level 5 enables both.
		mnuFormat_BulletsAndNumbering_IncreaseLevel.Enabled = (textControl.Selection.ListFormat.Type <> TXTextControl.ListType.None) AndAlso (textControl.Selection.ListFormat.Level < 10)
		mnuFormat_BulletsAndNumbering_DecreaseLevel.Enabled = (textControl.Selection.ListFormat.Type <> TXTextControl.ListType.None) AndAlso (textControl.Selection.ListFormat.Level > 1)
	End Sub
End Class
