' Handlers and helpers for the menus, toolbar, context menus and text control events of a
' word-processing user control built on TX Text Control. Most actions go straight to textControl
' or through small public wrappers such as Cut, Paste and Undo, which menu, toolbar and
' context-menu handlers all share. Handlers that change the document usually call RaiseChanged to
' notify the parent. The textControl header/footer activation events keep m_ActiveHeaderFooter up
' to date. The header/footer navigation methods and EnableToolbarButtons read that field and do
' little or nothing while it is Nothing. FileHandler handles saving, opening, export preparation
' and the IsUpdating flag that several event handlers check before doing anything.
Imports System.ComponentModel
Imports TXTextControl
Imports System.Drawing

Partial Public Class ucWinWord
    Inherits ucManagedControl


#Region "Menus"

#Region "Format"

#Region "Bullets and Numbering"

    ''' <summary>
    ''' Opens the library's list-format dialog for the selection and ignores its result, so the
    ''' parent is notified even when the dialog is cancelled.
    ''' </summary>
    Private Sub mnuFormat_BulletsAndNumbering_Attributes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_Attributes.Click
        textControl.ListFormatDialog()
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_IncreaseLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_IncreaseLevel.Click
        ' Raising the level and widening the left indent by one hanging indent go together, so
        ' each level sits one hanging indent further right. For example, a level-1 item with
        ' LeftIndent 360 and HangingIndent 360 becomes level 2 with LeftIndent 720.
        textControl.Selection.ListFormat.Level += 1
        textControl.Selection.ListFormat.LeftIndent += textControl.Selection.ListFormat.HangingIndent
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_DecreaseLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_DecreaseLevel.Click
        ' Mirror of IncreaseLevel: the level drops by one and the left indent shrinks by one
        ' hanging indent, so an item raised and then lowered ends up at its starting indent.
        textControl.Selection.ListFormat.Level -= 1
        textControl.Selection.ListFormat.LeftIndent -= textControl.Selection.ListFormat.HangingIndent
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_ArabicNumbers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_ArabicNumbers.Click
        ' The list type is set to Numbered before the number format, so a bulleted or plain
        ' paragraph becomes a numbered one. The other numbering handlers follow the same two steps
        ' with a different NumberFormat.
        textControl.Selection.ListFormat.Type = TXTextControl.ListType.Numbered
        textControl.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.ArabicNumbers
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_CapitalLetters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_CapitalLetters.Click
        textControl.Selection.ListFormat.Type = TXTextControl.ListType.Numbered
        textControl.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.CapitalLetters
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_Letters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_Letters.Click
        textControl.Selection.ListFormat.Type = TXTextControl.ListType.Numbered
        textControl.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.Letters
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_RomanNumbers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_RomanNumbers.Click
        textControl.Selection.ListFormat.Type = TXTextControl.ListType.Numbered
        textControl.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.RomanNumbers
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_SmallRomanNumbers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_SmallRomanNumbers.Click
        textControl.Selection.ListFormat.Type = TXTextControl.ListType.Numbered
        textControl.Selection.ListFormat.NumberFormat = TXTextControl.NumberFormat.SmallRomanNumbers
        RaiseChanged(Me, "90")
    End Sub

#End Region

    Private Sub mnuFormat_Columns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_Columns.Click
        ' The parent is notified only when the section dialog returns OK, unlike the list and
        ' header/footer dialogs in this region.
        If textControl.SectionFormatDialog(2) = System.Windows.Forms.DialogResult.OK Then
            'Section properly changed. Notify parent document
            RaiseChanged(Me, "90")
        End If
    End Sub

    Private Sub mnuFormat_BulletsAndNumbering_Bullets_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_BulletsAndNumbering_Bullets.Click
        ' Only the list type is changed here. The selection's current bullet settings are left as
        ' they are.
        textControl.Selection.ListFormat.Type = TXTextControl.ListType.Bulleted
        RaiseChanged(Me, "90")
    End Sub

    Private Sub mnuFormat_HeadersAndFooters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFormat_HeadersAndFooters.Click
        ' The dialog result is not checked, so the change notification follows every use of this
        ' menu item.
        textControl.SectionFormatDialog(1)
        RaiseChanged(Me, "90")
    End Sub

#End Region


#Region "Insert"

    ''' <summary>
    ''' Runs each time the Insert menu drops down, so the Hyperlink and Target items match what the
    ''' library reports it can add at the current input position. Any exception is shown to the
    ''' user, and the items keep their earlier enabled state.
    ''' </summary>
    Private Sub mnuInsert_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert.DropDownOpening
        Try
            mnuInsert_Hyperlink.Enabled = textControl.HypertextLinks.CanAdd
            mnuInsert_Target.Enabled = textControl.DocumentTargets.CanAdd
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Sub mnuInsert_File_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_File.Click
        Try
            ' FileHandler.Insert does the actual inserting. The parent is notified only if it
            ' returns without throwing.
            FileHandler.Insert()
            RaiseChanged(Me, "90")
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub


    ''' <summary>
    ''' Inserts an image at the input position as an inline character, so it moves with the
    ''' surrounding text.
    ''' </summary>
    Private Sub mnuInsert_Image_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_Image.Click
        ' load image
        Dim im As New TXTextControl.Image()

        ' add image
        textControl.Images.Add(im, TXTextControl.HorizontalAlignment.Left, -1, ImageInsertionMode.AsCharacter)

        ' The export filter and save mode are set on the image object after it is added.
        ' SaveAsData keeps the image data inside the document.
        im.ExportFilterIndex = 4
        im.SaveMode = ImageSaveMode.SaveAsData

        RaiseChanged(Me, "90")
    End Sub


    ''' <summary>
    ''' Creates a text frame of 2000 by 1000 in the text control's size units and inserts it inline
    ''' as a character at the input position.
    ''' </summary>
    Private Sub mnuInsert_TextFrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_TextFrame.Click
        ' default size
        Dim size As New Size(2000, 1000)

        ' create new text frame
        Dim tf As New TXTextControl.TextFrame(size)

        ' add text frame
        textControl.TextFrames.Add(tf, TXTextControl.HorizontalAlignment.Left, -1, TextFrameInsertionMode.AsCharacter)

        RaiseChanged(Me, "90")
    End Sub


    ''' <summary>
    ''' Hands the dialog the live text control, so the dialog itself edits the document. The parent
    ''' is notified after the dialog closes, whatever its result.
    ''' </summary>
    Private Sub mnuInsert_Hyperlink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_Hyperlink.Click
        Try
            Dim dlg As New frmWordHyperlink()
            dlg.txMain = Me.textControl
            dlg.ShowDialog()
            RaiseChanged(Me, "90")
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try

    End Sub

    ''' <summary>
    ''' Asks the user for a target name and adds a new document target with it. Cancelling the input
    ''' box ends the method early, and an empty name adds nothing and raises no change.
    ''' </summary>
    Private Sub mnuInsert_Target_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_Target.Click
        Try
            Dim strName As String = String.Empty

            ' strName starts empty and TextInputBox fills it in, so the check below sees what the
            ' user typed. The parent form is cast to the wrapper type, and if the cast fails the
            ' exception goes to the Catch.
            If (mdTools.TextInputBox(CType(Me.ParentForm, mdGlobals.clFormWrapper), mdGlobals._T("Name", Nothing), mdGlobals._T("Target Name:", Nothing), strName, Nothing, Nothing) <> System.Windows.Forms.DialogResult.OK) Then
                Return
            End If

            If (Not String.IsNullOrEmpty(strName)) Then
                Dim tgt As New TXTextControl.DocumentTarget(strName)
                Me.textControl.DocumentTargets.Add(tgt)
                RaiseChanged(Me, "90")
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try

    End Sub

    Private Sub mnuInsert_Section_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_Section.Click
        ' The break dialog gets the live text control, and the parent is notified after it closes
        ' whatever the user chose.
        Dim dlg As New frmWordInsertBreak()
        dlg.tx = Me.textControl
        dlg.ShowDialog()
        RaiseChanged(Me, "90")

    End Sub

    Private Sub mnuInsert_Field_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInsert_Field.Click
        ' Passes two fixed strings to FileHandler.AddField. No change notification is raised here.
        FileHandler.AddField("Beschreibung", "Feldname")
    End Sub


#End Region

#Region "View"

    ''' <summary>
    ''' Syncs the View menu check marks with the current view mode and the visibility of the
    ''' toolbar, button bar, status bar and both rulers. Headers and footers can be edited only in
    ''' page view.
    ''' </summary>
    Private Sub mnuView_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuView_Normal.Checked = textControl.ViewMode = TXTextControl.ViewMode.Normal
        mnuView_PageLayout.Checked = textControl.ViewMode = TXTextControl.ViewMode.PageView
        mnuView_Toolbar.Checked = toolStrip1.Visible
        mnuView_ButtonBar.Checked = buttonBar1.Visible
        mnuView_StatusBar.Checked = statusBar1.Visible
        mnuView_HorizontalRuler.Checked = rulerBar1.Visible
        mnuView_VerticalRuler.Checked = rulerBar2.Visible
        mnuView_HeadersAndFooters.Enabled = textControl.ViewMode = TXTextControl.ViewMode.PageView
    End Sub

    Private Sub mnuView_Normal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.ViewMode = TXTextControl.ViewMode.Normal
    End Sub

    Private Sub mnuView_PageLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.ViewMode = TXTextControl.ViewMode.PageView
    End Sub

    ''' <summary>
    ''' Makes sure a header exists and puts the caret into it. A header is added only when the
    ''' document has no headers or footers at all. If only a footer exists, Count is not zero, so no
    ''' header is added, GetItem returns Nothing and nothing is activated.
    ''' </summary>
    Private Sub mnuView_HeadersAndFooters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try

            If textControl.HeadersAndFooters.Count = 0 Then
                textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Header)
            End If

            ' Combines two activation flags, so the user can enter a header or footer with a mouse
            ' click and leave it with the keyboard.
            textControl.HeaderFooterActivationStyle = HeaderFooterActivationStyle.AllowActivationWithMouseClick Or HeaderFooterActivationStyle.AllowDeactivationWithKeyboard

            Dim headerfooter As TXTextControl.HeaderFooter = textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header)

            If headerfooter IsNot Nothing Then
                headerfooter.Activate()
            End If

        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

#Region "Toolbars"

    ''' <summary>
    ''' Each of these toggles flips the current visibility. mnuView_Popup later reads the same
    ''' Visible properties to set the check marks.
    ''' </summary>
    Private Sub mnuView_Toolbar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Toolbar.Click
        toolStrip1.Visible = Not (toolStrip1.Visible)
    End Sub

    Private Sub mnuView_ButtonBar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        buttonBar1.Visible = Not (buttonBar1.Visible)
    End Sub

    Private Sub mnuView_StatusBar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        statusBar1.Visible = Not (statusBar1.Visible)
    End Sub

    Private Sub mnuView_HorizontalRuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        rulerBar1.Visible = Not (rulerBar1.Visible)
    End Sub

    Private Sub mnuView_VerticalRuler_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        rulerBar2.Visible = Not (rulerBar2.Visible)
    End Sub

#End Region

    ''' <summary>
    ''' Checks only the menu entry whose value equals the current zoom factor exactly. A zoom of
    ''' 110, for example, leaves all seven entries unchecked.
    ''' </summary>
    Private Sub mnuView_Zoom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuView_Zoom_25.Checked = textControl.ZoomFactor = 25
        mnuView_Zoom_50.Checked = textControl.ZoomFactor = 50
        mnuView_Zoom_75.Checked = textControl.ZoomFactor = 75
        mnuView_Zoom_100.Checked = textControl.ZoomFactor = 100
        mnuView_Zoom_150.Checked = textControl.ZoomFactor = 150
        mnuView_Zoom_200.Checked = textControl.ZoomFactor = 200
        mnuView_Zoom_300.Checked = textControl.ZoomFactor = 300
    End Sub

    ''' <summary>
    ''' Each zoom handler sets one fixed percentage, and mnuView_Zoom_Click reflects it the next
    ''' time the menu opens.
    ''' </summary>
    Private Sub mnuView_Zoom_25_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.ZoomFactor = 25
    End Sub

    Private Sub mnuView_Zoom_50_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.ZoomFactor = 50
    End Sub

    Private Sub mnuView_Zoom_75_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.ZoomFactor = 75
    End Sub

    Private Sub mnuView_Zoom_100_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Zoom_100.Click
        textControl.ZoomFactor = 100
    End Sub

    Private Sub mnuView_Zoom_150_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Zoom_150.Click
        textControl.ZoomFactor = 150
    End Sub

    Private Sub mnuView_Zoom_200_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Zoom_200.Click
        textControl.ZoomFactor = 200
    End Sub

    Private Sub mnuView_Zoom_300_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Zoom_300.Click
        textControl.ZoomFactor = 300
    End Sub

#End Region


#Region "Edit"

    ''' <summary>
    ''' Syncs the Edit menu with the text control each time it opens. Cut and Copy both depend on
    ''' CanCopy, meaning there is something selected to copy.
    ''' </summary>
    Private Sub mnuEdit_Popup(ByVal sender As System.Object, ByVal e As System.EventArgs)
        mnuEdit_Undo.Enabled = textControl.CanUndo
        mnuEdit_Redo.Enabled = textControl.CanRedo
        mnuEdit_Cut.Enabled = textControl.CanCopy
        mnuEdit_Copy.Enabled = textControl.CanCopy
        mnuEdit_Paste.Enabled = textControl.CanPaste

        ' Labels the items with the library's name for the next undo or redo action, appended
        ' after a space. An empty action name leaves just "Undo " or "Redo ".
        mnuEdit_Undo.Text = "Undo " & textControl.UndoActionName
        mnuEdit_Redo.Text = "Redo " & textControl.RedoActionName

        Try
            ' Hyperlink editing is enabled when the input position is on either a hypertext link
            ' or a document link. Targets need a document target at the input position.
            mnuEdit_Hyperlink.Enabled = (textControl.HypertextLinks.GetItem() IsNot Nothing OrElse textControl.DocumentLinks.GetItem() IsNot Nothing)
            mnuEdit_Target.Enabled = (textControl.DocumentTargets.GetItem() IsNot Nothing)
        Catch ex As Exception
            ' Lookup failures are logged and ignored, so the two link items keep whatever enabled
            ' state they had before.
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The Edit menu handlers call the same public wrappers as the toolbar and context menus, so a
    ''' change to a wrapper applies to all three.
    ''' </summary>
    Private Sub mnuEdit_Undo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Undo()
    End Sub

    Private Sub mnuEdit_Redo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Redo()
    End Sub

    Private Sub mnuEdit_Cut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Cut()
    End Sub

    Private Sub mnuEdit_Copy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Copy()
    End Sub

    Private Sub mnuEdit_Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Paste()
    End Sub

    Private Sub mnuEdit_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.Clear()
    End Sub

    Private Sub mnuEdit_SelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.SelectAll()
    End Sub

    Private Sub mnuEdit_Find_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Find()
    End Sub

    Private Sub mnuEdit_Replace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        textControl.Replace()
    End Sub


#Region "Hyperlinks"

    ''' <summary>
    ''' Opens the same hyperlink dialog as Insert &gt; Hyperlink, with the live text control, but
    ''' raises no change notification itself.
    ''' </summary>
    Private Sub mnuEdit_Hyperlink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim dlg As New frmWordHyperlink()
            dlg.txMain = Me.textControl
            dlg.ShowDialog()
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try

    End Sub

    ''' <summary>
    ''' Renames the document target at the input position. When there is none, nothing happens and
    ''' no dialog opens.
    ''' </summary>
    Private Sub mnuEdit_Target_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' The name starts empty, so the input box opens blank rather than showing the target's
            ' current name.
            Dim strName As String = ""
            Dim target As TXTextControl.DocumentTarget = textControl.DocumentTargets.GetItem()
            If (Not target Is Nothing) Then
                If (mdTools.TextInputBox(New mdGlobals.clFormWrapper.clWinformsParentForm(ParentForm), mdGlobals._T("Targetname", Nothing), mdGlobals._T("Enter a name for this target:", Nothing), strName, Nothing, Nothing) <> System.Windows.Forms.DialogResult.OK) Then
                    Return
                End If

                ' An empty entry leaves the target's name unchanged.
                If Not String.IsNullOrEmpty(strName) Then
                    target.Name = strName
                End If
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try


    End Sub

#End Region

#End Region


#End Region

#Region "textControl"
    Private Sub textControl1_ImageRightClicked(ByVal sender As Object, ByVal e As TXTextControl.ImageEventArgs) Handles textControl.ImageRightClicked
    End Sub


    Private Sub textControl1_TextFrameRightClicked(ByVal sender As Object, ByVal e As TXTextControl.TextFrameEventArgs) Handles textControl.TextFrameRightClicked
    End Sub


    ''' <summary>
    ''' Builds the click point from the mouse coordinates. The Right-button case is empty.
    ''' </summary>
    Private Sub textControl1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles textControl.MouseDown
        Dim pt As New Point(e.X, e.Y)

        Select Case e.Button

            Case Windows.Forms.MouseButtons.Right
        End Select
    End Sub

    ''' <summary>
    ''' Every content change notifies the parent and refreshes the toolbar state. Unlike the
    ''' handlers below, this one has no IsUpdating check, so it also runs during FileHandler
    ''' updates.
    ''' </summary>
    Private Sub textControl1_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles textControl.Changed
        'Document has been changed. Notify parent document
        RaiseChanged(Me, "90")

        EnableToolbarButtons()
    End Sub

    Private Sub textControl1_DocumentLinkClicked(ByVal sender As Object, ByVal e As TXTextControl.DocumentLinkEventArgs) Handles textControl.DocumentLinkClicked
        ' While FileHandler reports an update in progress, link clicks are ignored.
        If FileHandler.IsUpdating Then
            Return
        End If

        ' The event's document link is handled as a TextField, and the view scrolls to it.
        Dim df As TXTextControl.TextField = e.DocumentLink
        df.ScrollTo()
    End Sub

    Private Sub textControl1_HypertextLinkClicked(ByVal sender As Object, ByVal e As TXTextControl.HypertextLinkEventArgs) Handles textControl.HypertextLinkClicked
        If FileHandler.IsUpdating Then
            Return
        End If

        If (e.HypertextLink.Target.StartsWith("http")) Then
            Global.mimevel.common.mdCommonTools.StartProcessOnFile(e.HypertextLink.Target)
        End If
    End Sub

    Private Sub textControl1_InputPositionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles textControl.InputPositionChanged
        ' Caret moves during a FileHandler update do not refresh the toolbar.
        If FileHandler.IsUpdating Then
            Return
        End If

        EnableToolbarButtons()
    End Sub

    ''' <summary>
    ''' Records which header or footer is being edited. SwitchBetweenHeaderAndFooter, GoToFirstPage,
    ''' GoToDefault, RemoveHeaderFooter and EnableToolbarButtons all depend on this field.
    ''' </summary>
    Private Sub textControl1_HeaderFooterActivated(ByVal sender As Object, ByVal e As TXTextControl.HeaderFooterEventArgs) Handles textControl.HeaderFooterActivated
        ' During a FileHandler update the activation is not recorded, so m_ActiveHeaderFooter
        ' keeps its earlier value.
        If FileHandler.IsUpdating Then
            Return
        End If

        m_ActiveHeaderFooter = e.HeaderFooter
        EnableToolbarButtons()
    End Sub

    Private Sub textControl1_HeaderFooterDeactivated(ByVal sender As Object, ByVal e As TXTextControl.HeaderFooterEventArgs) Handles textControl.HeaderFooterDeactivated
        If FileHandler.IsUpdating Then
            Return
        End If

        ' Clearing the field makes the header/footer navigation methods return early and disables
        ' the header/footer toolbar items on the refresh below.
        m_ActiveHeaderFooter = Nothing
        EnableToolbarButtons()
    End Sub

    Private Sub textControl1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles textControl.GotFocus
        EnableToolbarButtons()
    End Sub

#End Region

#Region "Functions and Methods"

#Region "File Functions"

    ''' <summary>
    ''' Prepares the export through FileHandler, then saves. Any failure in either step is shown to
    ''' the user, and the caption stays unchanged.
    ''' </summary>
    Public Sub FileSave()
        Try
            ' export the document to the destination data format
            ' e.g. save the stream to a database or file system.
            FileHandler.PrepareExport(True)
            FileHandler.FileSave(Nothing)
            ' The control's Text is updated only when a file name is known after saving. An empty
            ' name keeps the old caption.
            If FileHandler.DocumentFileName <> "" Then
                Me.Text = FileHandler.DocumentFileName
            End If
        Catch ex As Exception
            mdTools.ShowError(ex, Nothing, True)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: the file name is cleared first, the contents are reset, and IsDirty is
    ''' cleared last, so the empty document ends up not dirty even if the reset triggers change
    ''' handling.
    ''' </summary>
    Public Sub FileNew()
        FileHandler.DocumentFileName = ""

        textControl.ResetContents()

        FileHandler.IsDirty = False
    End Sub

    Public Sub FileOpen()
        FileHandler.FileOpenDialog()
    End Sub

#End Region

    ''' <summary>
    ''' Export preparation runs before printing, as in FileSave. The literal string is passed to the
    ''' library as the print job's document name.
    ''' </summary>
    Public Sub Print()
        ' export the document to the destination data format
        ' e.g. save the stream to a database or file system.
        FileHandler.PrepareExport(True)

        textControl.Print("mimevel Word Report")
    End Sub

    ''' <summary>
    ''' Same preparation as Print, followed by the library's preview with the same document name.
    ''' </summary>
    Public Sub PrintPreview()
        ' export the document to the destination data format
        ' e.g. save the stream to a database or file system.
        FileHandler.PrepareExport(True)

        textControl.PrintPreview("mimevel Word Report")
    End Sub

#Region "Edit Functions"

    ''' <summary>
    ''' These thin wrappers are the single path that menu, toolbar and context-menu handlers use for
    ''' clipboard, undo/redo and find actions.
    ''' </summary>
    Public Sub Cut()
        textControl.Cut()
    End Sub

    Public Sub Copy()
        textControl.Copy()
    End Sub

    Public Sub Paste()
        textControl.Paste()
    End Sub

    Public Sub Undo()
        textControl.Undo()
    End Sub

    Public Sub Redo()
        textControl.Redo()

    End Sub

    Public Sub Find()
        textControl.Find()
    End Sub


#End Region

#Region "Header/Footer Functions"

    ''' <summary>
    ''' Moves the caret between the matching header and footer: Header and Footer swap with each
    ''' other, and FirstPageHeader and FirstPageFooter swap with each other. A missing counterpart
    ''' is created before it is activated. Does nothing when no header or footer is active, and logs
    ''' and ignores failures.
    ''' </summary>
    Public Sub SwitchBetweenHeaderAndFooter()
        If m_ActiveHeaderFooter Is Nothing Then
            Return
        End If

        Try
            Select Case m_ActiveHeaderFooter.Type
                Case TXTextControl.HeaderFooterType.Footer
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header).Activate()
                    Else
                        textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Header)
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header).Activate()
                    End If

                Case TXTextControl.HeaderFooterType.Header
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer).Activate()
                    Else
                        textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Footer)
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer).Activate()
                    End If

                Case TXTextControl.HeaderFooterType.FirstPageFooter
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageHeader) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageHeader).Activate()
                    Else
                        textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.FirstPageHeader)
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageHeader).Activate()
                    End If

                Case TXTextControl.HeaderFooterType.FirstPageHeader
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageFooter) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageFooter).Activate()
                    Else
                        textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.FirstPageFooter)
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageFooter).Activate()
                    End If
            End Select

        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' From a default Header or Footer, activates the first-page counterpart only if it already
    ''' exists. Unlike the other navigation methods, it never creates one. Any other active type
    ''' does nothing.
    ''' </summary>
    Public Sub GoToFirstPage()
        If m_ActiveHeaderFooter Is Nothing Then
            Return
        End If

        Try
            Select Case m_ActiveHeaderFooter.Type
                Case TXTextControl.HeaderFooterType.Header
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageHeader) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageHeader).Activate()
                    End If

                Case TXTextControl.HeaderFooterType.Footer
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageFooter) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageFooter).Activate()
                    End If
            End Select
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every header or footer of the active one's type. There is no exception handling
    ''' here, so failures reach the caller.
    ''' </summary>
    Public Sub RemoveHeaderFooter()
        If m_ActiveHeaderFooter Is Nothing Then
            Return
        Else
            textControl.HeadersAndFooters.Remove(m_ActiveHeaderFooter.Type)
        End If
    End Sub

    ''' <summary>
    ''' The reverse of GoToFirstPage: from a first-page header or footer, activates the default one,
    ''' creating it first if missing. An active default header or footer does nothing.
    ''' </summary>
    Public Sub GoToDefault()
        If m_ActiveHeaderFooter Is Nothing Then
            Return
        End If

        Try
            Select Case m_ActiveHeaderFooter.Type

                Case TXTextControl.HeaderFooterType.FirstPageHeader
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header).Activate()
                    Else
                        textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Header)
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header).Activate()
                    End If

                Case TXTextControl.HeaderFooterType.FirstPageFooter
                    If Not textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer) Is Nothing Then
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer).Activate()
                    Else
                        textControl.HeadersAndFooters.Add(TXTextControl.HeaderFooterType.Footer)
                        textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Footer).Activate()
                    End If
            End Select
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the pages that belong to the section at the input position by comparing each page's
    ''' section number with that section's Number. For example, in a five-page document whose pages
    ''' 3 to 5 are in section 2, with the caret in section 2, the result is 3.
    ''' </summary>
    Public Function GetNumberOfPages() As Integer
        Dim intNumberOfPages As Integer = 0

        For i As Integer = 1 To textControl.Pages
            If textControl.GetPages()(i).Section = textControl.Sections.GetItem().Number Then
                intNumberOfPages += 1
            End If
        Next
        Return intNumberOfPages
    End Function

#End Region

#Region "Toolbar Buttons"

    ''' <summary>
    ''' Enables toolbar items by position in toolStrip1.Items, so reordering or inserting items in
    ''' the designer changes which buttons these lines control. Called on text changes, caret moves,
    ''' focus and header/footer (de)activation.
    ''' </summary>
    Public Sub EnableToolbarButtons()
        Try
            ' Items 6, 7 and 9 follow CanCopy, 8 follows CanPaste, and 11 and 12 follow CanUndo
            ' and CanRedo.
            Me.toolStrip1.Items(6).Enabled = Me.CanCopy
            Me.toolStrip1.Items(7).Enabled = Me.CanCopy
            Me.toolStrip1.Items(8).Enabled = Me.CanPaste
            Me.toolStrip1.Items(9).Enabled = Me.CanCopy
            Me.toolStrip1.Items(11).Enabled = Me.CanUndo
            Me.toolStrip1.Items(12).Enabled = Me.CanRedo

            If m_ActiveHeaderFooter IsNot Nothing Then
                Me.toolStrip1.Items(15).Enabled = True

                ' Enabled only when a default header exists, the current section has at least two
                ' pages, and the active part is not the default header itself. For example, a
                ' one-page section keeps this item disabled.
                Me.toolStrip1.Items(16).Enabled = (Not IsNothing(textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.Header)) AndAlso (GetNumberOfPages() >= 2) AndAlso Not (m_ActiveHeaderFooter.Type = TXTextControl.HeaderFooterType.Header))

                ' Enabled only when a first-page header exists and is not the one currently
                ' active.
                Me.toolStrip1.Items(17).Enabled = (Not IsNothing(textControl.HeadersAndFooters.GetItem(TXTextControl.HeaderFooterType.FirstPageHeader)) AndAlso Not (m_ActiveHeaderFooter.Type = TXTextControl.HeaderFooterType.FirstPageHeader))
                Me.toolStrip1.Items(18).Enabled = True
            Else
                Me.toolStrip1.Items(15).Enabled = False
                Me.toolStrip1.Items(16).Enabled = False
                Me.toolStrip1.Items(17).Enabled = False
                Me.toolStrip1.Items(18).Enabled = False
            End If

        Catch ex As Exception
            ' Any failure, such as a missing item index, is logged, and the buttons keep their
            ' previous state.
            mdLogger.LogException("Exception in EnableToolbarButtons: ", ex)
        End Try
    End Sub

#End Region

#End Region

#Region "Toolbar"


    Private Sub tsbtnFileNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnFileNew.Click
        FileNew()
    End Sub

    Private Sub tbtnFileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnFileOpen.Click
        FileOpen()
    End Sub

    Private Sub tsbtnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnPrint.Click
        Print()
    End Sub

    Private Sub tsbtnPrintPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnPrintPreview.Click
        PrintPreview()
    End Sub

    Private Sub tsbtnEditCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditCut.Click
        Cut()
    End Sub

    Private Sub tsbtnEditCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditCopy.Click
        Copy()
    End Sub

    Private Sub tsbtnEditPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditPaste.Click
        Paste()
    End Sub

    Private Sub tsbtnEditClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditClear.Click
        ' Calls the text control directly rather than a wrapper, the same as the Edit > Delete
        ' menu item.
        textControl.Clear()
    End Sub

    Private Sub tsbtnEditUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditUndo.Click
        Undo()
    End Sub

    Private Sub tsbtnEditRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditRedo.Click
        Redo()
    End Sub

    Private Sub tsbtnEditFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnEditFind.Click
        Find()
    End Sub

    Private Sub tsbtnSwitchHeaderFooter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnSwitchHeaderFooter.Click
        SwitchBetweenHeaderAndFooter()
    End Sub

    Private Sub tsbtnRemoveHaderFoooter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnRemoveHeaderFoooter.Click
        RemoveHeaderFooter()
    End Sub

    Private Sub tsbtnGoToDefaultHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnGoToDefaultHeader.Click
        GoToDefault()
    End Sub

    Private Sub tsbtnNavigateFirstPageHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbtnNavigateFirstPageHeader.Click
        GoToFirstPage()
    End Sub

#End Region

#Region "ContextMenus"

    ''' <summary>
    ''' Table properties are offered only when the input position is inside a table. The clipboard
    ''' items follow the same CanCopy and CanPaste rules as the Edit menu.
    ''' </summary>
    Private Sub ContextMenu_Text_Popup(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenu_Text.Opening
        ContextMenu_Text_TableProperties.Enabled = textControl.Tables.GetItem() IsNot Nothing

        ContextMenu_Text_Cut.Enabled = textControl.CanCopy
        ContextMenu_Text_Copy.Enabled = textControl.CanCopy
        ContextMenu_Text_Paste.Enabled = textControl.CanPaste
    End Sub

    ''' <summary>
    ''' The image and text-frame context menus use the same clipboard enabling rules as the text
    ''' context menu.
    ''' </summary>
    Private Sub ContextMenu_Images_Popup(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenu_Images.Opening
        ContextMenu_Images_Cut.Enabled = textControl.CanCopy
        ContextMenu_Images_Copy.Enabled = textControl.CanCopy
        ContextMenu_Images_Paste.Enabled = textControl.CanPaste
    End Sub

    Private Sub ContextMenu_TextFrames_Popup(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenu_TextFrames.Opening
        ContextMenu_TextFrames_Cut.Enabled = textControl.CanCopy
        ContextMenu_TextFrames_Copy.Enabled = textControl.CanCopy
        ContextMenu_TextFrames_Paste.Enabled = textControl.CanPaste

    End Sub

    Private Sub ContextMenu_TextFrames_Cut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_TextFrames_Cut.Click
        Cut()
    End Sub

    Private Sub ContextMenu_TextFrames_Copy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_TextFrames_Copy.Click
        Copy()
    End Sub

    Private Sub ContextMenu_TextFrames_Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_TextFrames_Paste.Click
        Paste()
    End Sub

    ''' <summary>
    ''' Opens the library's attribute dialog for text frames. No change notification is raised here.
    ''' </summary>
    Private Sub ContextMenu_TextFrames_FormatTextFrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_TextFrames_FormatTextFrame.Click
        textControl.TextFrameAttributesDialog()
    End Sub

    Private Sub ContextMenu_Images_Cut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Images_Cut.Click
        Cut()
    End Sub

    Private Sub ContextMenu_Images_Copy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Images_Copy.Click
        Copy()
    End Sub

    Private Sub ContextMenu_Images_Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Images_Paste.Click
        Paste()
    End Sub

    Private Sub ContextMenu_Images_FormatImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Images_FormatImage.Click
        textControl.ImageAttributesDialog()
    End Sub

    Private Sub ContextMenu_Text_Cut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_Cut.Click
        Cut()
    End Sub

    Private Sub ContextMenu_Text_Copy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_Copy.Click
        Copy()
    End Sub

    Private Sub ContextMenu_Text_Paste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_Paste.Click
        Paste()
    End Sub

    Private Sub ContextMenu_Text_Character_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_Character.Click
        textControl.FontDialog()
    End Sub

    Private Sub ContextMenu_Text_Paragraph_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_Paragraph.Click
        textControl.ParagraphFormatDialog()
    End Sub

    Private Sub ContextMenu_Text_BulletsAndNumbering_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_BulletsAndNumbering.Click
        textControl.ListFormatDialog()
    End Sub

    Private Sub ContextMenu_Text_InsertTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_InsertTable.Click
        ' The table dialog gets the live text control, and its result is not checked.
        Dim dlg As New frmWordInsertTable()
        dlg.tx = Me.textControl
        dlg.ShowDialog()
    End Sub

    Private Sub ContextMenu_Text_TableProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContextMenu_Text_TableProperties.Click
        textControl.TableFormatDialog()
    End Sub

    Private Sub mnuEdit_FieldProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit_FieldProperties.Click
        Try
            ' The parent is notified only when the field's edit dialog returns True. Any
            ' exception, including one from GetField, is logged and ignored, so no change is
            ' raised.
            If FileHandler.GetField().ShowEditDialog() Then
                RaiseChanged(Me, "90")
            End If
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub

    Private Sub SeitennummerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SeitennummerToolStripMenuItem.Click
        ' Word field PAGE: the number of the page the field stands on
        textControl.ApplicationFields.Add(New ApplicationField(ApplicationFieldFormat.MSWord, "PAGE", "1", Nothing))
        ' Like the NUMPAGES handler below, the field is added with "1" as its initial displayed
        ' text, and the parent is notified.
        RaiseChanged(Me, "90")
    End Sub

    Private Sub SeitenzahlToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SeitenzahlToolStripMenuItem.Click
        ' Word field NUMPAGES: the page count of the document
        textControl.ApplicationFields.Add(New ApplicationField(ApplicationFieldFormat.MSWord, "NUMPAGES", "1", Nothing))
        RaiseChanged(Me, "90")
    End Sub

    Private Sub BarcodeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BarcodeToolStripMenuItem.Click
        ' Adds a 1500 by 1500 barcode frame inline as a character at the input position.
        textControl.Barcodes.Add(New TXTextControl.DataVisualization.BarcodeFrame With {.Size = New Size(1500, 1500)}, TXTextControl.HorizontalAlignment.Left, -1, TextFrameInsertionMode.AsCharacter)
        RaiseChanged(Me, "90")
    End Sub

    Private Sub SilbentrennungAktiviertToolStripMenuItem_CheckedChanged(sender As Object, e As EventArgs) Handles SilbentrennungAktiviertToolStripMenuItem.CheckedChanged
        ' Runs on CheckedChanged, so setting the item's Checked state in code also switches
        ' hyphenation.
        textControl.IsHyphenationEnabled = SilbentrennungAktiviertToolStripMenuItem.Checked
    End Sub

    Private Sub btnShowAllFields_Click(sender As Object, e As EventArgs) Handles btnShowAllFields.Click
        ' Passes the button's current Checked state to FileHandler, which decides how fields are
        ' shown.
        FileHandler.SetShowAllFields(btnShowAllFields.Checked)
    End Sub

    Private Sub mnuSpellCheck_DropDownOpening(sender As Object, e As EventArgs) Handles mnuSpellCheck.DropDownOpening
        ' Syncs the check mark with the control's spell-checking state. The options entry is
        ' available only when a spell checker component is assigned.
        mnuSpellCheckCheckSpelling.Checked = textControl.IsSpellCheckingEnabled
        mnuSpellCheck_Options.Enabled = TxSpellChecker1 IsNot Nothing
    End Sub

    Private Sub mnuSpellCheckCheckSpelling_Click(sender As Object, e As EventArgs) Handles mnuSpellCheckCheckSpelling.Click
        ' Uses the item's Checked state as it is when Click fires. The spell-check dialog opens
        ' only when checking ends up enabled, and turning it off opens nothing.
        textControl.IsSpellCheckingEnabled = mnuSpellCheckCheckSpelling.Checked
        If textControl.IsSpellCheckingEnabled Then textControl.SpellCheckDialog()
    End Sub

    Private Sub mnuSpellCheck_Options_Click(sender As Object, e As EventArgs) Handles mnuSpellCheck_Options.Click
        TxSpellChecker1.OptionsDialog()
    End Sub

    ''' <summary>
    ''' Tab and the arrow keys stay in the text instead of moving the focus to the next control.
    ''' </summary>
    Private Sub textControl_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles textControl.PreviewKeyDown
        ' Marking these keys as input keys makes the text control handle them, so Tab and the
        ' arrow keys are not used for focus navigation.
        Select Case e.KeyCode
            Case Keys.Tab, Keys.Left, Keys.Right, Keys.Up, Keys.Down
                e.IsInputKey = True
        End Select
    End Sub

#End Region

End Class
