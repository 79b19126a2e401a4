' Hosts three kinds of tab pages (query editors, trace lists and interactive code editors) in one
' window, with a history of fired queries in a combo box above them. Each Add method builds a
' page, hooks the page's events to handlers on the form and advances a shared page counter.
' DeleteTab is the single teardown path: closing a page from a button, the keyboard or the tab
' strip, and closing the form, all go through it, and it unhooks exactly the handlers its Add
' method attached. Queries fired from any page land at the top of the history list, and picking a
' history entry routes it back into a page of the matching kind. Open pages can be written to and
' restored from an XML workspace file, and one is written to the temp folder on closing.
Imports System.Collections.ObjectModel

Partial Public Class frmTracerQueryAnalyzer

    ''' <summary>
    ''' History of fired statements; its List is the combo box's data source, so inserting at index
    ''' 0 puts the newest entry on top.
    ''' </summary>
    Private QueryList As clPersistentStringList

    ''' <summary>
    ''' Set while the form itself changes the history or selection, so that the combo handler does
    ''' not load that entry into a page.
    ''' </summary>
    Private mbBlockUpdate As Boolean = False
    ''' <summary>
    ''' Prefix for backed-up text; code that already starts with it is not backed up again when its
    ''' tab closes.
    ''' </summary>
    Private cstrAutoBackup As String = "-- AUTOBACKUP"

    Public Sub New(DataBlock As clDataBlock)
        MyBase.New(DataBlock, False)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        Icon = IconStore.GetImageAsIcon("tracer", 48)
        KeyPreview = True

        Text = " "
        QueryList = New clPersistentStringList("QueryAnalyzerCommands")
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
        ' The tab header size is scaled with the same factor as the form; the Nothing check covers
        ' scaling before the tab control exists.
        If TabMainTracer IsNot Nothing Then TabMainTracer.ItemSize = mdTools.Scale(TabMainTracer.ItemSize, factor)
    End Sub


    ''' <summary>
    ''' Without the tracer right, holding Shift and passing the admin password check still opens the
    ''' window; otherwise False is returned. The window works on a new data block from the caller's
    ''' engine, not on the caller's block.
    ''' </summary>
    Public Shared Function ShowNewTracerQueryAnalyzer(oDataBlock As clDataBlock) As Boolean
        If Not mdGlobals.RightsManager.CheckRight("fnShowtracer", "") Then
            If Not (KeyIsDown(Keys.ShiftKey) AndAlso clRightsManagement.CheckAdminPWD(False)) Then Return False
        End If
        Dim frm = New frmTracerQueryAnalyzer(oDataBlock.GetDataEngine().GetNewDataBlock("frmTracerQueryAnalyzer:ShowNewTracerQueryAnalyzer", False))
        frm.ShowWithPos()
        Return True
    End Function


    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Bound before Initialized is set to True; the combo handler does nothing until that flag
        ' is set.
        comboSQL.ComboBox.DataSource = QueryList.List
        Initialized = True
        MyBase.OnLoad(e)
        Try
            ' Grouping the window in the taskbar is optional, so a failure here must not stop
            ' loading.
            clWindows7Helpers.SetWindowGroup(Me.Handle, "QueryAnalyzer")
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
        ' Opens the first page: a query page, or an interactive code editor if Shift is held.
        AddNewWindow()
        TranslateControl(Me)
        SetTitle(_T("- Tracer", Nothing))
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        AddQuery(, True)
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        DeleteTab()
    End Sub

    Private Sub btnAddTraceWnd_Click(sender As Object, e As EventArgs) Handles btnAddTraceWnd.Click
        AddTracer()
    End Sub

    Private Sub btnInteractiveCode_Click(sender As Object, e As EventArgs) Handles btnInteractiveCode.Click
        AddInteractiveCodeEditor()
    End Sub
    ''' <summary>
    ''' An existing tab with that caption is returned instead of a new one, cast directly to a query
    ''' analyzer. Without a name the caption comes from lCnt: with lCnt at 3 the page is "Page 3"
    ''' and lCnt becomes 4.
    ''' </summary>
    Public Function AddQuery(Optional strName As String = Nothing, Optional bSelectTab As Boolean = False) As ucQueryAnalyzer
        Dim TabPage As TabPage = FindTab(strName)
        If TabPage IsNot Nothing Then
            Return DirectCast(TabPage.Controls(0), ucQueryAnalyzer)
        End If

        TabPage = New TabPage()
        Dim uc As New ucQueryAnalyzer(DataBlock)
        uc.TabIndex = 0
        TabPage.Text = Coalesce(strName, "Page " + lCnt.ToString())
        TabPage.ImageKey = "code,16"
        lCnt += 1
        TabPage.Controls.Add(uc)
        uc.Dock = DockStyle.Fill
        ' These three handlers must match the RemoveHandler calls in DeleteTab.
        AddHandler uc.QueryFired, AddressOf QueryFiredByTab
        AddHandler uc.NewWindow, AddressOf AddNewWindow
        AddHandler uc.CloseWindow, AddressOf DeleteTabFromKeyboard
        TabMainTracer.TabPages.Add(TabPage)
        If bSelectTab Then TabMainTracer.SelectedTab = TabPage
        Return uc
    End Function

    ''' <summary>
    ''' Always selects the new page and registers the list with mdTracer; DeleteTab calls
    ''' RemoveTracer as the counterpart.
    ''' </summary>
    Public Function AddTracer() As ucTraceList
        Dim TabPage As New TabPage()
        Dim uc As New ucTraceList()
        uc.TabIndex = 0
        TabPage.Text = "Page " + lCnt.ToString()
        lCnt += 1
        TabPage.Controls.Add(uc)
        TabPage.ImageKey = "clipboard,16"
        uc.Dock = DockStyle.Fill
        ' A query requested from the trace list opens in a new query page via RunQuery.
        AddHandler uc.RunQuery, AddressOf RunQuery

        TabMainTracer.TabPages.Add(TabPage)
        TabMainTracer.SelectedTab = TabPage
        mdTracer.AddTracer(uc)
        Return uc
    End Function
    Public Function AddInteractiveCodeEditor() As ucTracerInteractiveCodeEditor
        Dim TabPage As New TabPage()
        Dim uc As New ucTracerInteractiveCodeEditor(DataBlock)
        uc.TabIndex = 0
        TabPage.Text = "Page " + lCnt.ToString()
        TabPage.ImageKey = "script,16"
        lCnt += 1
        TabPage.Controls.Add(uc)
        uc.Dock = DockStyle.Fill
        AddHandler uc.QueryFired, AddressOf QueryFiredByTab
        AddHandler uc.NewWindow, AddressOf AddNewWindow
        AddHandler uc.CloseWindow, AddressOf DeleteTabFromKeyboard

        TabMainTracer.TabPages.Add(TabPage)
        TabMainTracer.SelectedTab = TabPage
        Return uc
    End Function

    ''' <summary>
    ''' Without an argument the selected tab is closed. Returns True when there is nothing left to
    ''' close, which ends the loop in FormClosing, and False when the tab is not found, a command is
    ''' still running or the page declines in BeforeClosing.
    ''' </summary>
    Public Function DeleteTab(Optional NameOrIndex As Object = Nothing) As Boolean
        If TabMainTracer.TabPages.Count = 0 Then Return True

        Dim tabToDel As TabPage = TabMainTracer.SelectedTab
        If NameOrIndex IsNot Nothing Then
            tabToDel = FindTab(NameOrIndex)
            If tabToDel Is Nothing Then Return False
        End If
        Dim tabContent = TryCast(tabToDel.Controls(0), ucQueryAnalyzer)
        Dim tracer = TryCast(tabToDel.Controls(0), ucTraceList)
        Dim tabContentIC = TryCast(tabToDel.Controls(0), ucTracerInteractiveCodeEditor)
        If tabContent IsNot Nothing Then
            If tabContent.IsRunning() Then
                MessageBox.Show(Me, _T("Cannot close the form until the pending asynchronous command has completed. Please wait..."))
                Return False
            End If
            If Not tabContent.BeforeClosing() Then Return False

            Dim code As String = tabContent.ctrCodeEditor.Text
            ' Non-empty editor text goes into the history behind the marker and a timestamp, so it
            ' can be picked from the combo box after the tab is gone.
            If Not String.IsNullOrEmpty(code) AndAlso Not code.StartsWith(cstrAutoBackup) Then
                QueryFiredByTab($"{cstrAutoBackup} {Now.ToString()}" + vbCrLf + code)
            End If
            RemoveHandler tabContent.QueryFired, AddressOf QueryFiredByTab
            RemoveHandler tabContent.NewWindow, AddressOf AddNewWindow
            RemoveHandler tabContent.CloseWindow, AddressOf DeleteTabFromKeyboard
            tabContent.Dispose()
        ElseIf tracer IsNot Nothing Then
            RemoveTracer(tracer)
            RemoveHandler tracer.RunQuery, AddressOf RunQuery
            tracer.Dispose()
        ElseIf tabContentIC IsNot Nothing Then

            If tabContentIC.IsRunning() Then
                MessageBox.Show(Me, _T("Cannot close the form until the pending asynchronous command has completed. Please wait..."))
                Return False
            End If
            RemoveHandler tabContentIC.QueryFired, AddressOf QueryFiredByTab
            RemoveHandler tabContentIC.NewWindow, AddressOf AddNewWindow
            RemoveHandler tabContentIC.CloseWindow, AddressOf DeleteTabFromKeyboard
            tabContentIC.Dispose()
        End If

        ' The new index is taken before removal, from the selected index and not from the deleted
        ' tab's position. With 3 tabs and the last (2) selected, Min(2, 1) selects index 1;
        ' closing the only tab gives -1, leaving no selection.
        Dim iSelIdx As Integer = Min(TabMainTracer.SelectedIndex, TabMainTracer.TabPages.Count - 2)
        TabMainTracer.TabPages.Remove(tabToDel)
        TabMainTracer.SelectedIndex = iSelIdx

        Return True
    End Function

    ''' <summary>
    ''' A value that parses as an integer is used as a tab index; anything else is compared
    ''' case-insensitively with each caption.
    ''' </summary>
    Public Function FindTab(NameOrIndex As Object) As TabPage
        Dim idx As Integer = -1
        If NameOrIndex IsNot Nothing AndAlso Integer.TryParse(NameOrIndex, idx) Then
            Return TabMainTracer.TabPages(idx)
        Else
            For Each tp As TabPage In TabMainTracer.TabPages
                If tp.Text.EqualsCI(MakeText(NameOrIndex)) Then Return tp
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes frm(0) or frm("Page 1") return that tab's query analyzer, or Nothing if the tab is
    ''' missing or hosts another page kind.
    ''' </summary>
    Default Public ReadOnly Property Windows(NameOrIndex As Object) As ucQueryAnalyzer
        Get
            Dim tp As TabPage = FindTab(NameOrIndex)
            If tp IsNot Nothing Then
                Return TryCast(tp.Controls(0), ucQueryAnalyzer)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handles the NewWindow event from pages as well as the initial page in OnLoad; Shift chooses
    ''' the code editor.
    ''' </summary>
    Friend Sub AddNewWindow()
        If (KeyIsDown(Keys.ShiftKey)) Then
            AddInteractiveCodeEditor()
        Else
            AddQuery(, True)
        End If
    End Sub

    ''' <summary>
    ''' Leaves the last remaining tab open.
    ''' </summary>
    Public Sub DeleteTabFromKeyboard()
        If TabMainTracer.TabPages.Count > 1 Then DeleteTab()
    End Sub

    ''' <summary>
    ''' Shared by all three Add methods and never decreased, so captions keep rising after tabs are
    ''' closed.
    ''' </summary>
    Private lCnt As Integer = 1

    ''' <summary>
    ''' The data block is synchronised with the main form's selection before anything else. A
    ''' statement equal to the selected history entry is not added again; otherwise it is inserted
    ''' at the top and selected, with mbBlockUpdate keeping the combo handler from loading it back
    ''' into a page.
    ''' </summary>
    Public Sub QueryFiredByTab(strSQL As String)
        SetUniqueIDsFromMain(DataBlock)

        If comboSQL.SelectedItem IsNot Nothing AndAlso strSQL = comboSQL.SelectedItem.ToString() Then Exit Sub
        mbBlockUpdate = True
        QueryList.Add(strSQL, 0)
        comboSQL.SelectedIndex = 0
        mbBlockUpdate = False
    End Sub

    ''' <summary>
    ''' Takes a copy of the block's table keys, loads each selected main-form row into the block and
    ''' drops its table from the copy. Tables still left in the copy are removed from the block. If
    ''' the block holds tables A and B and only rows of A are selected, B is removed; with no main
    ''' form, every table is removed.
    ''' </summary>
    Friend Shared Sub SetUniqueIDsFromMain(oTargetDataBlock As clDataBlock)
        Dim TableList = New Collection(Of TableMap.Entry)(oTargetDataBlock.Rows.Keys.ToList())

        If MainForm IsNot Nothing Then
            For Each rID In MainForm.GetSelectedRIDs()
                If (rID Is Nothing) OrElse rID.IsEmpty() OrElse rID.Table Is DummyTable() Then Continue For
                oTargetDataBlock.GetRow(rID, False, False)
                TableList.Remove(rID.Table)
            Next
        End If
        For Each Table In TableList
            oTargetDataBlock.Rows.Remove(Table)
        Next
    End Sub

    ''' <summary>
    ''' Always opens a new selected query page and runs the statement there.
    ''' </summary>
    Public Sub RunQuery(strSQL As String)
        AddQuery(, True)
        Dim uc = TryCast(TabMainTracer.SelectedTab.Controls(0), ucQueryAnalyzer)
        If uc IsNot Nothing Then uc.RunQuery(strSQL)
    End Sub

    ''' <summary>
    ''' Bound to DropDownClosed and also called from OnKeyDown. Entries containing "'VB.NET" or
    ''' "//C#" count as code. A code entry while a query page is shown opens a new code editor, and
    ''' a SQL entry while a code editor is shown opens a new query page without selecting it.
    ''' Otherwise the entry replaces the current page's text if it is idle; a trace page ignores it.
    ''' </summary>
    Private Sub comboSQL_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboSQL.DropDownClosed

        If Initialized AndAlso comboSQL.SelectedItem IsNot Nothing AndAlso Not mbBlockUpdate Then

            Dim tabContent = TryCast(TabMainTracer.SelectedTab.Controls(0), ucQueryAnalyzer)
            Dim tabContentMRU = TryCast(TabMainTracer.SelectedTab.Controls(0), ucTracerInteractiveCodeEditor)

            Dim addMRUCode = (comboSQL.SelectedItem.ToString().ContainsCI("'VB.NET") OrElse
                comboSQL.SelectedItem.ToString().ContainsCI("//C#"))
            If (addMRUCode AndAlso tabContent IsNot Nothing) Then
                AddInteractiveCodeEditor().SetCodeText(comboSQL.SelectedItem.ToString())
            ElseIf (Not addMRUCode AndAlso tabContentMRU IsNot Nothing) Then
                AddQuery().SetQuery(comboSQL.SelectedItem.ToString())
            ElseIf tabContent IsNot Nothing AndAlso Not tabContent.IsRunning() Then
                tabContent.SetQuery(comboSQL.SelectedItem.ToString())
            ElseIf tabContentMRU IsNot Nothing AndAlso Not tabContentMRU.IsRunning Then
                tabContentMRU.SetCodeText(comboSQL.SelectedItem.ToString())
            End If
        End If
    End Sub

    Private Sub btnClearHistory_Click(sender As Object, e As EventArgs) Handles btnClearHistory.Click

        ' Button1 is the "clear list" choice; Serialize then stores the emptied list.
        If (ShowInfo(_T("Liste löschen?", Nothing), _T("Wollen Sie die Liste der zuletzt ausgeführten Abfragen wirklich löschen?", Nothing), Nothing, Nothing, {_T("Liste löschen", Nothing), _T("Löschen abbrechen", Nothing)}) = enButtons.Button1) Then
            mbBlockUpdate = True
            QueryList.Clear()
            QueryList.Serialize()
            mbBlockUpdate = False

        End If
    End Sub

    ''' <summary>
    ''' Gives keyboard focus to the page content whenever the form is activated or the tab changes.
    ''' </summary>
    Private Sub TabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.Activated, TabMainTracer.SelectedIndexChanged
        If TabMainTracer.SelectedTab IsNot Nothing AndAlso TabMainTracer.SelectedTab.Controls.Count > 0 Then TabMainTracer.SelectedTab.Controls(0).Focus()
    End Sub

    Private Sub TabMain_TabPageClose(sender As Object, e As TabPageClosingEventArgs) Handles TabMainTracer.TabPageClosing
        ' Closing from the tab strip goes through the same checks as the buttons, using the tab's
        ' index.
        DeleteTab(TabMainTracer.TabPages.IndexOf(e.TabPage))
    End Sub

    Private Sub frmTracerQueryAnalyzer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Saved before any tab is removed, so the file lists every open page even if closing is
        ' later cancelled.
        AutoSaveWindow()
        Try
            Visible = False
            SuspendLayout()
            SetRedrawEnabled(Me, False)
            ' Removes the selected tab until none remain; on the first refusal closing is
            ' cancelled, and tabs already removed stay removed.
            While TabMainTracer.TabPages.Count > 0
                If Not DeleteTab(Nothing) Then
                    e.Cancel = True
                    Return
                End If
            End While
        Finally
            ResumeLayout()
            SetRedrawEnabled(Me, True)
            Invalidate(True)
        End Try
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Ctrl+1 and Ctrl+2 load the first and second history entries, and KeyPreview set in the
        ' constructor lets them work from any child control. F4 opens the history list, and
        ' Ctrl+F4 closes the current tab unless it is the last.
        If (e.KeyCode = Keys.D1 Or e.KeyCode = Keys.D2) AndAlso e.Modifiers = Keys.Control Then
            comboSQL.ComboBox.SelectedIndex = If(e.KeyCode = Keys.D1, 0, 1)
            comboSQL_SelectedIndexChanged(Me, EventArgs.Empty)
        ElseIf (e.KeyCode = Keys.F4 AndAlso e.Modifiers = Keys.None) Then
            comboSQL.ComboBox.Focus()
            comboSQL.ComboBox.DroppedDown = True
        ElseIf (e.KeyCode = Keys.F4 AndAlso e.Modifiers = Keys.Control) Then
            DeleteTabFromKeyboard()
        Else
            MyBase.OnKeyDown(e)
        End If
    End Sub

    ''' <summary>
    ''' Writes one tab element per page hosting an IQueryAnalyzerWindow, with an inner element named
    ''' after the control's type and holding its definition; btnLoadWorkspace_Click chooses the page
    ''' kind by that name. Pages without such a control are skipped.
    ''' </summary>
    Private Function GetWorkspaceDefXml() As String

        Dim ElementsToWrite = New List(Of XElement)
        For Each tp As TabPage In TabMainTracer.TabPages
            Dim qa = tp.Controls.OfType(Of IQueryAnalyzerWindow).FirstOrDefault()
            If qa Is Nothing Then Continue For

            ElementsToWrite.Add(<tab caption=<%= tp.Name %>>
                                    <<%= qa.GetType().Name %>>
                                        <%= qa.GetDefinition() %>
                                    </>
                                </tab>)
        Next
        Dim doc = <?xml version="1.0"?>
                  <tabs>
                      <%= ElementsToWrite.Select(Function(x) x) %>
                  </tabs>
        Return doc.ToString
    End Function

    Public Sub AutoSaveWindow()
        Try
            ' The file goes to the temp folder, and RotateFile runs before the new content is
            ' written. Errors are shown through ShowError but are caught here, so form closing
            ' goes on.
            Dim strAutoSaveFn As String = IO.Path.GetTempPath + SoftwareName + "-autosave.xtrcws"
            mdAutoUpdate.RotateFile(strAutoSaveFn, 10)
            Dim strFileContent As String = GetWorkspaceDefXml()
            IO.File.WriteAllText(strAutoSaveFn, strFileContent)
        Catch ex As Exception
            ShowError(ex, Nothing, True)
        End Try
    End Sub

    Private Sub btnSaveWorkspace_Click(sender As Object, e As EventArgs) Handles btnSaveWorkspace.Click
        Try

            ' Builds the same document as GetWorkspaceDefXml before the dialog is shown.
            Dim ElementsToWrite = New List(Of XElement)
            For Each tp As TabPage In TabMainTracer.TabPages
                Dim qa = tp.Controls.OfType(Of IQueryAnalyzerWindow).FirstOrDefault()
                If qa Is Nothing Then Continue For

                ElementsToWrite.Add(<tab caption=<%= tp.Name %>>
                                        <<%= qa.GetType().Name %>>
                                            <%= qa.GetDefinition() %>
                                        </>
                                    </tab>)
            Next
            Dim doc = <?xml version="1.0"?>
                      <tabs>
                          <%= ElementsToWrite.Select(Function(x) x) %>
                      </tabs>

            Dim dlgOpen As New SaveFileDialog
            dlgOpen.Filter = "mimevel Tracer Workspace (*.xtrcws)|*.xtrcws"
            dlgOpen.DefaultExt = ".xtrcws"
            dlgOpen.Title = _T("Offene Tabs dieses Fensters als Workspace speichern")
            If dlgOpen.ShowDialog = DialogResult.OK Then
                IO.File.WriteAllText(dlgOpen.FileName, doc.ToString)
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub btnLoadWorkspace_Click(sender As Object, e As EventArgs) Handles btnLoadWorkspace.Click
        Try

            Dim dlgOpen As New OpenFileDialog
            dlgOpen.DefaultExt = ".xtrcws"
            dlgOpen.Filter = "mimevel Tracer Workspace (*.xtrcws)|*.xtrcws"
            dlgOpen.Title = _T("Workspace aus Datei wiederherstellen")
            If dlgOpen.ShowDialog() = DialogResult.OK Then
                Dim doc = XDocument.Parse(IO.File.ReadAllText(dlgOpen.FileName))

                ' Loaded pages are added next to the open ones. The first child of each tab
                ' element decides the page kind, and a query page whose name matches an open tab
                ' reuses that tab.
                For Each xelem As XElement In doc.<tabs>...<tab>
                    xelem = xelem.FirstNode
                    Dim qa As IQueryAnalyzerWindow
                    If xelem.Name = "ucQueryAnalyzer" Then
                        qa = AddQuery(xelem.@Caption)
                    ElseIf xelem.Name = "ucTraceList" Then
                        qa = AddTracer()
                    ElseIf xelem.Name = "ucTracerInteractiveCodeEditor" Then
                        qa = AddInteractiveCodeEditor()
                    Else
                        ' An unknown element name is reported and that tab skipped, so the rest of
                        ' the file still loads.
                        ShowError(_TF("Unknown Type {0}", xelem.Name.ToString()))
                        Continue For
                    End If

                    ' Each page kind restores its own content from its element through the shared
                    ' interface.
                    qa.SetDefinition(xelem)

                Next

            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Friend Sub ClearLog()

    End Sub
End Class
