' Gives a tabbed window for browsing, editing, saving, checking and deleting stored script
' modules. On load, every code item is put into a searchable grid sorted by Table and then Name.
' Double-clicking a row or calling ShowCode opens the item in a nested CodeTabPage, and selects
' the existing tab instead when that same item is already open. Each tab owns one editor, keeps a
' Dirty flag and raises Change, which the form uses to enable the save button for the selected
' tab. Saving writes through the code item, reads the stored code back and then checks it. Grid
' column widths and the splitter position are written to settings only after loading is done.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.IO
Imports eAgentur.clCodeItems


Public Class frmCodeCenter
  Inherits frmManagedForm

  ''' <summary>
  ''' Item list bound to the grid. It is created only in the Load handler, so creating scripts,
  ''' deleting, searching and OpenScriptAndSelectMethod all need the form to have loaded first.
  ''' </summary>
  Private moData As clCodeItems
  Private moDataBlock As clDataBlock
  ''' <summary>
  ''' Becomes True only at the end of the Load handler, so width and splitter events raised while
  ''' saved values are being restored do not write those values straight back.
  ''' </summary>
  Private IsInitialized As Boolean = False

  ''' <summary>
  ''' One editor tab per code item. Dirty tracks unsaved edits, and Change is forwarded only for
  ''' saveable items.
  ''' </summary>
  Public Class CodeTabPage
    Inherits TabPage

    Public Event Change(ByVal Sender As Object, ByVal e As Global.System.EventArgs)

    Public WithEvents CodeMax As New eAgentur.ucCodeMax

    ''' <summary>
    ''' ShowCode compares this reference to decide whether a tab for an item is already open.
    ''' </summary>
    Public CodeItem As clCodeItems.clCode

    Public Sub New(ByVal DataBlock As clDataBlock,
                   oCode As clCode)

      MyBase.New()

      ' The trailing spaces only pad the first caption. The first edit replaces the caption with
      ' Name & "*", and a successful save replaces it with Name.
      Text = oCode.Name & "   "

      ImageKey = oCode.IconName & ",16"
      Me.CodeItem = oCode

      ' Without save rights for the item's table, the text source is made read-only, so edits
      ' cannot be typed at all.
      If Not RightsManager.CheckRightSaveAllow(CodeItem.Table) Then
        CodeMax.TextSource.ReadOnly = True
      End If

      Dim strCode As String = oCode.GetCode(DataBlock, True)

      CodeMax.Language = oCode.CodeType

      CodeMax.Text = strCode
      CodeMax.TabIndex = 0
      CodeMax.Dock = DockStyle.Fill

      ' For tables in ProductionReadOnlyConfigTables and for table "93", the editor's read-only
      ' state is taken from ConfigReadOnly.
      If oCode.Table.IsAnyOf(ProductionReadOnlyConfigTables) OrElse oCode.Table = "93" Then
        CodeMax.ReadOnly = ConfigReadOnly
      End If

      Controls.Add(Me.CodeMax)

      ' Clears the dirty state so a freshly opened tab starts clean, even if loading the text
      ' raised a change.
      Me.Dirty = False

    End Sub

    ''' <summary>
    ''' Unsaveable items and missing save rights end with an error and leave Dirty unchanged. A
    ''' failing save shows the exception and also keeps the tab dirty.
    ''' </summary>
    Public Sub Save(ByVal DataBlock As clDataBlock)

      If Not CodeItem.Saveable Then
        ShowError(_T("Dieses Script kann nicht gesichert werden.", Nothing))
        Exit Sub
      End If

      If Not RightsManager.CheckRightSaveAllow(CodeItem.Table) Then
        ShowError(_T("Es sind leider keine Rechte erteilt worden, um Anwendungscode zu verändern.", Nothing))
        Exit Sub
      End If

      Dim strCode As String

      Try
        CodeItem.Save(DataBlock, CodeMax.Text)

        ' After a successful save, the marker text decides the language. A VB.NET item whose text
        ' contains "//C#" but not "'VB.NET" becomes C#, and a C# item with "'VB.NET" but no "//C#"
        ' becomes VB.NET.
        If CodeItem.CodeType.IsAnyOf(New String() {"VB.NET", "C#"}) Then
          If CodeItem.CodeType.IsAnyOf(New String() {"VB.NET", "C#"}) Then
            If Not CodeMax.Text.ContainsCI("'VB.NET") AndAlso CodeItem.CodeType = "VB.NET" AndAlso CodeMax.Text.ContainsCI("//C#") Then
              CodeItem.CodeType = "C#"
              If CodeItem.Name.EndsWithCI(".vb") Then
                ' Cuts the last three characters and appends the new suffix. For example,
                ' "Tool.vb" (7 characters) becomes "Tool" and then "Tool.cs".
                CodeItem.Name = CodeItem.Name.Substring(0, CodeItem.Name.Length - 3) + ".cs"
              End If
              ' The image key is rebuilt from IconName after the switch, in the same "name,16"
              ' form the constructor uses.
              ImageKey = CodeItem.IconName & ",16"

            ElseIf Not CodeMax.Text.ContainsCI("//C#") AndAlso CodeItem.CodeType = "C#" AndAlso CodeMax.Text.ContainsCI("'VB.NET") Then
              CodeItem.CodeType = "VB.NET"
              If CodeItem.Name.EndsWithCI(".cs") Then
                CodeItem.Name = CodeItem.Name.Substring(0, CodeItem.Name.Length - 3) + ".vb"
              End If
              ImageKey = CodeItem.IconName & ",16"
            End If
          End If

        End If

      Catch ex As Exception
        ShowError(ex, Nothing, True)
        Exit Sub
      End Try

      'Code nach dem Speichern erneut auslesen. Eingaben des Benutzers könnten verändert worden sein.
      strCode = CodeItem.GetCode(DataBlock, True)
      If Not String.IsNullOrEmpty(strCode) Then
        CodeMax.Text = strCode
      End If
      Me.Dirty = False
      ' Drops both the "*" marker and the constructor's padding spaces. This is reached only when
      ' the save did not throw.
      Text = CodeItem.Name
    End Sub

    ''' <summary>
    ''' Set to True by an edit to a saveable item, and to False after construction and after a
    ''' completed save. The form reads it to enable btnFileSave.
    ''' </summary>
    Public Property Dirty As Boolean

    ''' <summary>
    ''' Applies the same marker-based language switch as Save, but while typing, so the name and
    ''' icon follow the text before anything is stored. Edits to unsaveable items are ignored
    ''' completely: no Dirty flag, no "*" and no Change event.
    ''' </summary>
    Private Sub CodeMax_Change(Sender As Object, e As EventArgs) Handles CodeMax.Change
      If CodeItem.Saveable Then
        Me.Dirty = True
        If CodeItem.CodeType.IsAnyOf(New String() {"VB.NET", "C#"}) Then
          If CodeItem.CodeType.IsAnyOf(New String() {"VB.NET", "C#"}) Then
            If Not CodeMax.Text.ContainsCI("'VB.NET") AndAlso CodeItem.CodeType = "VB.NET" AndAlso CodeMax.Text.ContainsCI("//C#") Then
              CodeItem.CodeType = "C#"
              If CodeItem.Name.EndsWithCI(".vb") Then
                CodeItem.Name = CodeItem.Name.Substring(0, CodeItem.Name.Length - 3) + ".cs"
              End If
              ImageKey = CodeItem.IconName & ",16"

            ElseIf Not CodeMax.Text.ContainsCI("//C#") AndAlso CodeItem.CodeType = "C#" AndAlso CodeMax.Text.ContainsCI("'VB.NET") Then
              CodeItem.CodeType = "VB.NET"
              If CodeItem.Name.EndsWithCI(".cs") Then
                CodeItem.Name = CodeItem.Name.Substring(0, CodeItem.Name.Length - 3) + ".vb"
              End If
              ImageKey = CodeItem.IconName & ",16"
            End If
          End If

        End If
        ' The caption is rebuilt from Name only once. Later edits find the "*" already there and
        ' leave the caption alone.
        If Not Me.Text.EndsWith("*"c) Then
          Me.Text = CodeItem.Name & "*"
        End If
        ' Raised after Dirty is set, so the form's handler reads the new value when it enables the
        ' save button.
        RaiseEvent Change(Sender, e)
      End If
    End Sub

    ''' <summary>
    ''' Returns the editor's check result. TestCode in this form discards it.
    ''' </summary>
    Public Function Check(oDataBlock As clDataBlock) As mdScriptEngine.clScriptException
      Return Me.CodeMax.Check(oDataBlock)
    End Function

  End Class

  Private Sub frmDevCenter_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    ' Items are sorted by Table, then Name, before binding. The search box is wired to the grid as
    ' its filter input.
    moData = New clCodeItems(Me.DataBlock, True, False, Nothing)
    moData.ApplySort({"Table", "Name"}, New clCodeItems.clCode())
    Me.CodeBrowser.DataSource = moData
    Me.CodeBrowser.SearchTextBoxControl = Me.TextSearch

    For Each oColumn As DataGridViewColumn In Me.CodeBrowser.Columns
      ' Each width is stored under "CodeCenterColWidth" plus the column's DataPropertyName, with
      ' the current width as the default.
      oColumn.Width = GetSetting("CodeCenterColWidth" & oColumn.DataPropertyName, oColumn.Width,
                                 "ListView_Settings", 20)
    Next

    Me.SplitContainer1.SplitterDistance =
      GetSetting("CodeCenterColWidth_SplitterDistance", Me.SplitContainer1.SplitterDistance,
                                 "ListView_Settings", 150)

    IsInitialized = True
  End Sub

  ''' <summary>
  ''' Although the name says CellClick, this handles DoubleClick. The Finally block restores the
  ''' cursor even when opening throws.
  ''' </summary>
  Private Sub CodeBrowser_CellClick(sender As Object, e As EventArgs) Handles CodeBrowser.DoubleClick
    Try
      Me.CodeBrowser.Cursor = Cursors.WaitCursor
      ShowCode()
    Finally
      Me.CodeBrowser.Cursor = Cursors.Default
    End Try
  End Sub

  Public Sub ShowCode()
    If CodeBrowser.SelectedItem IsNot Nothing Then
      Dim oCode As clCodeItems.clCode = CType(CodeBrowser.SelectedItem, clCodeItems.clCode)
      ShowCode(oCode)
    End If
  End Sub
  ''' <summary>
  ''' Opening works once per item: a reference match selects the existing tab. A new tab gets its
  ''' change and key handlers before it is added and selected.
  ''' </summary>
  Public Sub ShowCode(oCode As clCode)
    ' Looping with CodeTabPage as the element type requires every page in TabMain to be a
    ' CodeTabPage.
    For Each oTab As CodeTabPage In TabMain.TabPages
      If oTab.CodeItem Is oCode Then
        TabMain.SelectedTab = oTab
        Exit Sub
      End If
    Next

    Dim oTP As New CodeTabPage(DataBlock, oCode)

    AddHandler oTP.Change, AddressOf CodeMax_Change
    AddHandler oTP.CodeMax.KeyPress, AddressOf CodeMax_KeyPress

    TabMain.TabPages.Add(oTP)
    TabMain.SelectedTab = oTP
  End Sub

  ''' <summary>
  ''' Reads Dirty from the selected tab rather than from the sender.
  ''' </summary>
  Private Sub CodeMax_Change(Sender As Object, e As EventArgs)
    If TabMain.SelectedTab IsNot Nothing Then
      btnFileSave.Enabled = DirectCast(TabMain.SelectedTab, CodeTabPage).Dirty
    End If
  End Sub

  ''' <summary>
  ''' Also handles ControlAdded, so the buttons are refreshed when a tab is added.
  ''' </summary>
  Private Sub TabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabMain.SelectedIndexChanged, TabMain.ControlAdded
    If TabMain.SelectedTab Is Nothing Then
      btnFileSave.Enabled = False
      btnDeleteData.Enabled = False
      tbtnShowReport.Enabled = False
      tbtnShowCustomForm.Enabled = False
      Exit Sub
    Else
      btnFileSave.Enabled = DirectCast(TabMain.SelectedTab, CodeTabPage).Dirty
      btnDeleteData.Enabled = True
      ' The report button is enabled only for identifiers with TableID "90", and the custom-form
      ' button only for "91".
      tbtnShowReport.Enabled = DirectCast(TabMain.SelectedTab, CodeTabPage).CodeItem.Identifier.TableID = "90"
      tbtnShowCustomForm.Enabled = DirectCast(TabMain.SelectedTab, CodeTabPage).CodeItem.Identifier.TableID = "91"
    End If
  End Sub


  Private Sub btnFileSave_Click(sender As Object, e As EventArgs) Handles btnFileSave.Click
    ' The check in TestCode runs even when Save stopped early because of an error or missing
    ' rights.
    SaveCode()
    TestCode()
  End Sub

  Private Sub SaveCode()
    If TabMain.SelectedTab IsNot Nothing Then
      DirectCast(TabMain.SelectedTab, CodeTabPage).Save(DataBlock)
      ' If the save failed, Dirty stays True and the button stays enabled.
      btnFileSave.Enabled = DirectCast(TabMain.SelectedTab, CodeTabPage).Dirty
    End If
  End Sub

  Private Sub TestCode()
    If TabMain.SelectedTab IsNot Nothing Then
      DirectCast(TabMain.SelectedTab, CodeTabPage).Check(Me.DataBlock)
    End If
  End Sub

  ''' <summary>
  ''' Checks all modules and opens tabs for the failing ones, at most 11: the loop exits only once
  ''' nShown exceeds 10.
  ''' </summary>
  Private Sub CheckCompleteCode()
    Using CallBack As New clProgressCallback(1, Me)
      CallBack.Start()
      Dim oCodes As List(Of clCodeItems.clCode) = mdScripting.CheckCompleteCode(Me.DataBlock, CallBack)
      ' A Nothing result shows no message at all.
      If Not oCodes Is Nothing Then
        Dim nShown As Integer = 0
        For Each oCode As clCodeItems.clCode In oCodes
          If nShown > 10 Then Exit For
          Me.ShowCode(oCode)
          nShown += 1
        Next
        If oCodes.Count = 0 Then
          ShowInfo(_T("Prüfung abgeschlossen", Nothing), _T("Alle hinterlegten Scripte konnten compiliert werden.", Nothing), Nothing, Nothing, Nothing)
        ElseIf oCodes.Count = 1 Then
          ShowInfo(_T("Prüfung abgeschlossen", Nothing), _T("Ein Modul kann nicht fehlerfrei kompiliert werden.", Nothing), Nothing, Nothing, Nothing)
        Else
          ShowInfo(_T("Prüfung abgeschlossen", Nothing), _TF("Es konnten {0} hinterlegte Scripte nicht compiliert werden.", oCodes.Count), Nothing, Nothing, Nothing)
          ' Example: with 15 failures, 11 tabs open, 11 < 15, and a text file listing all 15 names
          ' is created. A single failure is always opened, so it never reaches this branch.
          If nShown < oCodes.Count Then
            ShowInfo(_T("Info", Nothing), _T("Einige Script Module konnten nicht geöffnet werden. Diese werden in eine Text Datei geschrieben und Ihnen zur Verfügung gestellt.", Nothing), Nothing, Nothing, Nothing)
            Dim strNames As String = _T("Die nicht kompilierbaren Scripte sind die Folgenden:", Nothing) &
                                     String.Join(vbCrLf, (From oCode In oCodes Select name = oCode.Name).ToArray)
            ' The names are written as UTF-16 bytes, because Encoding.Unicode is UTF-16
            ' little-endian.
            Dim bytNames As Byte() = System.Text.Encoding.Unicode.GetBytes(strNames)
            Dim oFilename = GetTemporaryFileName("txt", True, "", "")
            ' The file is written and opened only when the temporary path exists. Otherwise the
            ' missing path is reported.
            If Directory.Exists(oFilename.Path) Then
              WriteBinaryFile(oFilename.BuildUp(), bytNames)
              Call ShellExecute("OPEN", oFilename.BuildUp(), Nothing)
            Else
              ShowError(_TF("Die Datei mit den nicht compilierbaren Scripten kann nicht angezeigt werden. Der Pfad {0} existiert nicht.", oFilename.Path))
            End If
          End If
        End If
      End If
    End Using
  End Sub

  ''' <summary>
  ''' Removes the selected tab without looking at Dirty, so unsaved edits in it are dropped.
  ''' </summary>
  Private Sub CloseTab()
    If TabMain.SelectedTab IsNot Nothing Then
      Dim oTab As CodeTabPage = DirectCast(TabMain.SelectedTab, CodeTabPage)
      TabMain.TabPages.Remove(oTab)
    End If
  End Sub

  ''' <summary>
  ''' KeyData must match the exact combination, so Ctrl+Shift+S does not save. Ctrl+S saves without
  ''' checking, unlike the save button. Ctrl+T checks the code. Ctrl+F4 closes the tab without
  ''' setting Handled.
  ''' </summary>
  Private Sub CodeMax_KeyPress(Sender As Object, e As KeyEventArgs)
    Select Case e.KeyData
      Case Keys.S Or Keys.Control
        SaveCode()
        e.Handled = True
      Case Keys.T Or Keys.Control
        TestCode()
        e.Handled = True
      Case Keys.F4 Or Keys.Control
        CloseTab()
    End Select
  End Sub


  Private Sub btnNewScript_Click(sender As Object, e As EventArgs) Handles btnNewScript.Click

    Dim strScriptName As String = String.Empty
    Dim dr As DialogResult = TextInputBox(Me, _T("Modulname", Nothing), _T("Bitte geben Sie den Namen des Scriptes ein", Nothing), strScriptName, Nothing, Nothing)
    ' Names shorter than 5 characters, or a cancelled dialog, create nothing. The language and
    ' default code are both derived from the name.
    If dr = DialogResult.OK AndAlso Not String.IsNullOrEmpty(strScriptName) AndAlso Len(strScriptName) >= 5 Then
      Dim strCodeType As String = clCodeItems.clCode.GetCodeTypeFromModulName(strScriptName)
      Dim strDefaultCode As String = clCodeItems.clCode.GetDefaultCodeFromModulName(strScriptName)
      Dim oCode As clCode = clCodeItems.clCode.Factory(strScriptName, DataBlock, False)
      If oCode IsNot Nothing Then
        ' Items whose table is "9H" keep the type and code that Factory gave them.
        If oCode.Table <> "9H" Then
          oCode.CodeType = strCodeType
          oCode.Code = strDefaultCode
        End If
        ' The item is added with a re-sort, selected in the grid and opened, so the tab being
        ' filled is the selected one.
        moData.AddWithReSort(oCode)
        Me.CodeBrowser.SelectedItem = oCode
        ShowCode(oCode)
        If oCode.Code IsNot Nothing Then
          ' The editor text is replaced with the item's code, or else the default code, plus a
          ' trailing CRLF.
          DirectCast(TabMain.SelectedTab, CodeTabPage).CodeMax.Text = oCode.Code & vbCrLf
        ElseIf strDefaultCode IsNot Nothing Then
          DirectCast(TabMain.SelectedTab, CodeTabPage).CodeMax.Text = strDefaultCode & vbCrLf
        End If
      End If
    End If
  End Sub

  Private Sub btnDeleteData_Click(sender As Object, e As EventArgs) Handles btnDeleteData.Click
    If TabMain.SelectedTab IsNot Nothing Then
      Dim oCode As clCode = DirectCast(TabMain.SelectedTab, CodeTabPage).CodeItem
      ' Only an explicit No cancels the deletion.
      If MsgBox(_TF("Möchten Sie das Modul {0} löschen?", oCode.Name), vbYesNo, _T("Modul löschen", Nothing)) = vbNo Then
        Exit Sub
      End If
      ' The item leaves the list and its tab closes before Delete runs. If Delete throws, the item
      ' is already gone from the browser.
      moData.Remove(oCode)
      Me.CloseTab()
      oCode.Delete(Me.DataBlock)
    End If
  End Sub

  Private Sub btnFindSymbol_Click(sender As Object, e As EventArgs) Handles btnFindSymbol.Click
    Dim oSearch As New frmCodeSearch(Me.DataBlock, Me, moData)
    oSearch.ShowDialogWithPos(Me)
  End Sub

  Private Sub btnCheckCode_Click(sender As Object, e As EventArgs) Handles btnCheckCode.Click
    Try
      TestCode()
    Catch ex As Exception
      ' Exceptions from checking are passed to SilentlyIgnoreException rather than shown.
      SilentlyIgnoreException(ex)
    End Try
  End Sub

  Private Sub btnCheckAllCode_Click(sender As Object, e As EventArgs) Handles btnCheckAllCode.Click
    Try
      Me.CheckCompleteCode()
    Catch ex As Exception
      SilentlyIgnoreException(ex)
    End Try
  End Sub

  Private Sub btnExpand_Click(sender As Object, e As EventArgs) Handles btnExpand.Click
    ' Toggles the browser panel. The chevron points right while it is collapsed and left while it
    ' is shown, matching the image set in OnLoad.
    Me.SplitContainer1.Panel1Collapsed = Not Me.SplitContainer1.Panel1Collapsed
    If Me.SplitContainer1.Panel1Collapsed Then
      Me.btnExpand.Image = mimevel.res.Instances.Image("chevronright_16")
    Else
      Me.btnExpand.Image = mimevel.res.Instances.Image("chevronleft_16")
    End If
  End Sub

  Private Sub btnInsertDefault_Click(sender As Object, e As EventArgs) Handles btnInsertDefault.Click
    If TabMain.SelectedTab IsNot Nothing Then
      Dim oTP As CodeTabPage = DirectCast(TabMain.SelectedTab, CodeTabPage)
      Dim oCode = oTP.CodeItem

      ' Confirmation is asked only when stored code already exists. An empty module is replaced
      ' without a prompt.
      If oCode.GetCode(Me.DataBlock, False).IsNotEmpty Then
        If MsgBox(_TF("Möchten Sie den Code {0} ersetzen?", oCode.Name), vbYesNo, _T("Code ersetzen", Nothing)) = vbNo Then
          Exit Sub
        End If
      End If

      ' A False result from SetDefault leaves the editor and buttons unchanged.
      If Not oCode.SetDefault(Me.DataBlock) Then
        Exit Sub
      End If

      Dim CodeText = oCode.GetCode(Me.DataBlock, False)
      If Not String.IsNullOrEmpty(CodeText) Then
        oTP.CodeMax.Text = CodeText
      End If

      ' Enables saving directly, without setting the tab's Dirty flag.
      btnFileSave.Enabled = True
    End If
  End Sub

  Private Sub CodeBrowser_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles CodeBrowser.ColumnWidthChanged
    ' Any single width change rewrites the stored widths of all columns.
    If IsInitialized Then
      For Each oColumn As DataGridViewColumn In Me.CodeBrowser.Columns
        SetSetting("CodeCenterColWidth" & oColumn.DataPropertyName, oColumn.Width, "ListView_Settings")
      Next
    End If
  End Sub

  Private Sub SplitContainer1_SplitterMoved(sender As Object, e As EventArgs) Handles SplitContainer1.SplitterMoved
    If IsInitialized Then
      SetSetting("CodeCenterColWidth_SplitterDistance", Me.SplitContainer1.SplitterDistance, "ListView_Settings")
    End If
  End Sub


  ''' <summary>
  ''' Assigned in OnLoad, so a form counts as the shared instance only after it has loaded.
  ''' </summary>
  Private Shared gmInstance As frmCodeCenter = Nothing

  ''' <summary>
  ''' Returns a new form with a fresh data block when no loaded instance exists or it is disposed.
  ''' Because the new form is stored only in its OnLoad, repeated calls before showing create
  ''' separate forms.
  ''' </summary>
  Public Shared ReadOnly Property GetInstance() As frmCodeCenter
    Get
      If gmInstance Is Nothing OrElse gmInstance.IsDisposed Then
        Return New frmCodeCenter(clDataEngine.GetNewDataBlock("frmCodeCenter.GetInstance()"))
      Else
        Return gmInstance
      End If
    End Get
  End Property

  ''' <summary>
  ''' Parameterless constructor for the designer. It takes no data block.
  ''' </summary>
  Protected Sub New()
    ' This call is required by the Windows Form Designer.
    Me.InitializeComponent()
  End Sub

  Public Sub New(ByVal DataBlock As clDataBlock)
    MyBase.New(DataBlock, True)
    Me.InitializeComponent()
    Me.Initialized = True
  End Sub

  ''' <summary>
  ''' Shows the form, filters the grid to VB.NET items and attaches a one-shot DataBindingComplete
  ''' handler. The search text is set last, so the handler catches the binding that follows. It
  ''' removes itself first, so it runs for that single binding only.
  ''' </summary>
  Public Sub ShowScript(strScriptName As String, Optional nLine As Integer = -1, Optional strMethodName As String = Nothing)
    Me.ShowWithPos(Nothing)
    Me.CodeBrowser.Filter = "[CodeType] = 'VB.NET'"
    Dim Scriptshown As DataGridViewBindingCompleteEventHandler
    Scriptshown = Sub()
                    RemoveHandler CodeBrowser.DataBindingComplete, Scriptshown

                    ' Lets pending UI messages run, so the grid selection and then the new tab
                    ' exist before the next step.
                    Application.DoEvents()
                    Me.ShowCode()
                    Application.DoEvents()
                    Me.SelectMethodInCurrentScript(nLine, strMethodName)
                  End Sub
    AddHandler CodeBrowser.DataBindingComplete, Scriptshown
    Me.TextSearch.Text = strScriptName
  End Sub

  Private Sub SelectMethodInCurrentScript(Optional nLine As Integer = -1, Optional strMethodName As String = Nothing)
    Dim oCodeMax As ucCodeMax
    Dim ptPos As Point
    If TypeOf Me.TabMain.SelectedTab Is eAgentur.frmCodeCenter.CodeTabPage Then
      oCodeMax = DirectCast(Me.TabMain.SelectedTab, eAgentur.frmCodeCenter.CodeTabPage).CodeMax
      oCodeMax.Focus()
      If strMethodName IsNot Nothing Then
        nLine = oCodeMax.CodeMax.Text.IndexOf(strMethodName)
        oCodeMax.CodeMax.Lines.Find(" " & strMethodName, CType(96, Veldevik.Editor.TextSource.SearchOptions), Nothing, ptPos, Nothing, Nothing, False)
        If ptPos.Y > 0 Then
          oCodeMax.SelectLine(ptPos.Y, -1, -1)
        End If
      ElseIf nLine > -1 AndAlso Me.TabMain.SelectedTab IsNot Nothing Then
        DirectCast(Me.TabMain.SelectedTab, eAgentur.frmCodeCenter.CodeTabPage).CodeMax.SelectLine(nLine - 1, -1, -1)
      End If
    End If
  End Sub

#Region "OnLoad/OnResize/Size in Registry"
  ''' <summary>
  ''' Sets the toolbar images and disables the report and form buttons until a matching tab is
  ''' selected. It then sizes the filter box, registers this form as the shared instance and
  ''' translates the controls.
  ''' </summary>
  Protected Overrides Sub OnLoad(e As EventArgs)
    MyBase.OnLoad(e)

    btnFileSave.Image = mimevel.res.Instances.Image("save_16")
    btnNewScript.Image = mimevel.res.Instances.Image("add_16")
    btnDeleteData.Image = mimevel.res.Instances.Image("delete_16")
    btnFindSymbol.Image = mimevel.res.Instances.Image("search_16")
    btnCheckCode.Image = mimevel.res.Instances.Image("warning_16")
    btnCheckAllCode.Image = mimevel.res.Instances.Image("ok_16")
    btnInsertDefault.Image = mimevel.res.Instances.Image("code_16")
    btnExpand.Image = mimevel.res.Instances.Image("chevronleft_16")
    tbtnShowReport.Image = mimevel.res.Instances.Image("btnReportEdit_16")
    tbtnShowCustomForm.Image = mimevel.res.Instances.Image("form_16")
    tbtnShowReport.Enabled = False
    tbtnShowCustomForm.Enabled = False

    Me.TextSearch.Focus()
    ' The filter text box fills the search control minus the width of the unfilter button.
    Me.TextSearch.txtFilter.Width = Me.TextSearch.Width - Me.TextSearch.btnUnfilter.Width

    gmInstance = Me

    TranslateControl(Me)
    Me.SetTitle(_T("", Nothing))

  End Sub

  Public Sub frmCodeCenter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' Outside the system theme, the status bar and toolbar container use the window background and
    ' the search box loses its border.
    If Not clTheme.IsSystemTheme Then
      StatusBar.BackColor = SystemColors.Window
      TSContainer.BackColor = SystemColors.Window
      TextSearch.BorderStyle = Windows.Forms.BorderStyle.None
    End If
  End Sub

  Protected Overrides Sub OnResize(e As EventArgs)
    MyBase.OnResize(e)
  End Sub

#End Region

  Private Sub tbtnShowReport_Click(sender As Object, e As EventArgs) Handles tbtnShowReport.Click
    Try
      ' Shows the report designer only if it is hidden, then selects the current module's
      ' identifier in its explorer. Any error is shown.
      Dim frm = frmFrameBerichtsdesigner.GetInstance(Me.DataBlock)
      If Not frm.Visible Then
        frm.ShowWithPos()
      End If
      Dim [Module] = DirectCast(TabMain.SelectedTab, CodeTabPage).CodeItem.Identifier
      frm.mctrDataExplorer.SelectItem([Module], False)
    Catch ex As Exception
      ShowError(ex, Nothing, True)
    End Try
  End Sub

  Private Sub tbtnShowCustomForm_Click(sender As Object, e As EventArgs) Handles tbtnShowCustomForm.Click
    ' The custom-form designer gets its own data block. The progress indicator is disposed by
    ' Using once the form is shown and the selection is set.
    Dim frm = frmFrameCustomForms.GetInstance(Me.DataBlock.GetDataEngine().GetNewDataBlock("frmMain:mnuCustomizeFormDesigner_Click", False))
    Using frmIndeterminatedProgress.Show()
      frm.ShowWithPos()
      frm.SelectedCustomForm = DirectCast(TabMain.SelectedTab, CodeTabPage).CodeItem.Identifier.Key
    End Using
  End Sub

  Public Sub x() Handles CodeBrowser.SizeChanged

  End Sub

  ''' <summary>
  ''' Looks the module up by name and reuses an open tab through ShowCode. An unknown name only
  ''' shows a message.
  ''' </summary>
  Public Sub OpenScriptAndSelectMethod(strModule As String, Optional strMethodName As String = Nothing)
    Dim oModule As clCodeItems.clCode = moData.FindModuleByName(strModule)
    If oModule IsNot Nothing Then
      ShowCode(oModule)
      SelectMethodInCurrentScript(-1, strMethodName)
    Else
      Windows.Forms.MessageBox.Show(Me, _TF("Script {0} not found", strModule))
    End If
  End Sub

End Class
