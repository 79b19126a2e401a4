' Edits a Word-style report template for an output query inside an embedded text editor. It lists
' the columns returned by the query's linked sub-queries and lets the user insert those columns
' and code markers as form fields. Fill has to run first: it takes the output service from the
' grandparent frame, builds the report object over the editor's file handler, loads both combo
' boxes and fills the field list. Every insert and Save goes through that report object. The field
' list keeps a master copy so the search box can filter it without running the queries again.
Imports eAgentur
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.ColumnHeader
Imports garveLin.clSearchInControls
Imports eAgentur.clExecLayer
Imports eAgentur.mdLogger
Imports eAgentur.clDataBlock
Imports eAgentur.mdForm
Imports garveLin.clButtonsHelper
Imports eAgentur.clDataBlock.clSaveSession
Imports System.Linq
Imports eAgentur.mdTools
Imports eAgentur.mdGlobals
Imports garveLin.clRowData
Imports eAgentur.mdFormPosition
Imports eAgentur.mdReport
Imports eAgentur.clWordReport
Imports eAgentur.clOutputProService

Namespace Global.garveLin
Public Class frmBerichtDesignerOutputProWord
    Inherits frmManagedForm

    Private mOldWordInfo As FormInfo
    ''' <summary>
    ''' Master copy of every field item built by the last FillList; the search filter rebuilds the
    ''' visible list from it.
    ''' </summary>
    Private mcolFields As New List(Of ListViewItem)
    ''' <summary>
    ''' Set in Fill; FillList and the insert handlers use it and moWordReport, so they need a prior
    ''' Fill with enFillFields.
    ''' </summary>
    Private moOutputProService As clOutputProService
    Private moWordReport As clWordReport

    Public Sub New()

        InitializeComponent()
        ' The editor is created after InitializeComponent because it is added to scMain.Panel2,
        ' which must already exist.
        InitWordControl()

        Initialized = True

    End Sub

    Public Sub New(ctrDataBlock As clDataBlock)
        MyBase.New(ctrDataBlock)
        InitializeComponent()
        InitWordControl()

        Initialized = True
    End Sub

    Protected Overrides Overloads Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)

        TranslateControl(Me)
        SetTitle(_T("Word-Designer"))

    End Sub

    Public Shared Shadows Function GetInstance() As frmBerichtDesignerOutputProWord

        Return GetSingletonFormInstance(GetType(frmBerichtDesignerOutputProWord))

    End Function
    Private Sub InitWordControl()
        ' Built in code and docked to fill the split container's second panel.
        ctlWord = New ucWinWord With {
            .AllowDrop = True,
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Location = New System.Drawing.Point(0, 0),
            .MinimumSize = New System.Drawing.Size(700, 300),
            .Name = "ctlWord",
            .Size = New System.Drawing.Size(700, 370),
            .TabIndex = 0
        }
        scMain.Panel2.Controls.Add(ctlWord)
    End Sub

    ''' <summary>
    ''' Rebuilds the field list from the column names of the sub-queries linked to the query named
    ''' in the RE row. When bExecuteMainQuery is set, the main query runs first inside the same
    ''' transaction as the sub-query reads. Names go into a HashSet, so a column shared by several
    ''' sub-queries is listed once.
    ''' </summary>
    Public Sub FillList(Optional bExecuteMainQuery As Boolean = False)

        Dim oTransAction As clSqlTransaction = Nothing
        Dim oDataEngine As clDataEngine = DataBlock.GetDataEngine()

        Try

            lvwFields.BeginUpdate()

            lvwFields.Items.Clear()
            mcolFields.Clear()

            Dim ctrField As clRowData.clFieldData = DataBlock.Rows(xtbl.RE.Table).FieldData(xtbl.RE.Query)

            Dim strQueryName As String

            strQueryName = ctrField.ValueString

            ' The list and master copy are already cleared, so an empty or unlinked query name
            ' leaves an empty list. Finally still calls EndUpdate.
            If IsEmpty(strQueryName) OrElse Not moOutputProService.LinkedQueries.ContainsKey(strQueryName) Then Exit Sub

            Dim ctrOutputProQuery As clOutputProService.clOutputProQuery

            ctrOutputProQuery = moOutputProService.LinkedQueries(strQueryName)

            If IsEmpty(ctrOutputProQuery.MainQuery) OrElse
                ctrOutputProQuery.SubQueries.Count = 0 Then Exit Sub

            Dim col As New HashSet(Of String)

            'update layer...
            oTransAction = oDataEngine.ExecLayer.TryBeginTrans()

            If IsNotEmpty(ctrOutputProQuery.MainQuery) AndAlso bExecuteMainQuery Then

                oDataEngine.ExecLayer.ExecuteScalar(ParseUserParameters(DataBlock, New clVBA(DataBlock, "frmBerichtDesignerOutputProWord.FillList"), ctrOutputProQuery.MainQuery, False, Nothing),,, True)

            End If

            For Each oVB As KeyValuePair(Of String, String) In ctrOutputProQuery.SubQueries

                ' With no sub-table selected, every sub-query contributes; otherwise only the one
                ' whose key equals the selected key does.
                If Not IsNotEmpty(cboSubTable.SelectedKey) OrElse oVB.Key.Equals(cboSubTable.SelectedKey) Then

                    Dim dtable As DataTable

                    dtable = oDataEngine.GetDataTableFromQuery(oVB.Value, True)

                    For Each dc As DataColumn In dtable.Columns

                        col.Add(dc.ColumnName)

                    Next

                End If

            Next
            If col.Count > 0 Then
                If lvwFields.Items.Count = 0 Then
                    For Each f As String In col

                        Dim oListItem As ListViewItem

                        ' Key, text and sub-item are all the column name, so the name and text
                        ' built on double-click are equal for these items.
                        oListItem = lvwFields.Items.Add(f, f, "")
                        oListItem.SubItems.Add(f)
                        mcolFields.Add(oListItem)
                    Next
                End If
            End If

            oDataEngine.ExecLayer.CommitTrans(oTransAction)

        Catch oExc As Exception

            ' Any failure while querying rolls back the transaction begun above and shows the
            ' error.
            oDataEngine.ExecLayer.RollbackTrans(oTransAction)
            ShowError(oExc,, True)

        Finally
            lvwFields.EndUpdate()

        End Try

    End Sub

    Public Overrides Sub Fill(ByVal nMode As clDataBlock.enFillMode, ByVal oIdentifier As clRowIdentifier)

        ' The mode is a bit set, so only the enFillFields bit is tested; other fill modes do
        ' nothing here.
        If (nMode And enFillMode.enFillFields) > 0 Then
            ' Assumes the parent's parent is a frmFrameBerichtsdesigner; any other host throws on
            ' this cast.
            moOutputProService = CType(ParentForm.ParentForm, frmFrameBerichtsdesigner).OutputProService

            moWordReport = New clWordReport(DataBlock, DataBlock.GetRow(oIdentifier),
                                        New clPrintJob(DataBlock, oIdentifier), Nothing, True, ctlWord.FileHandler, Nothing, True, moOutputProService.OutputProReport)
            cboSubTable.LoadWithArray(moOutputProService.GetSubTablesForComboBox())

            FillFromatComboBox()

            ' Only this call runs the main query; later refreshes from the sub-table combo do not.
            FillList(True)

        End If

    End Sub

    Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)

        ctlWord.BeforeSave() 'called manually before saving report...

        ' The report was built over the editor's FileHandler in Fill, which is why the editor's
        ' BeforeSave has to run first.
        moWordReport.Save()


    End Sub
    Private Sub FillFromatComboBox()
        cboFormat.LoadWithArray(clOutputProService.FormatDefinitionsForComboBox())
    End Sub
    ''' <summary>
    ''' Switching the sub-table refilters the field list without running the main query again.
    ''' </summary>
    Private Sub cboSubTable_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSubTable.SelectedIndexChanged

        FillList()

    End Sub


    ''' <summary>
    ''' Case-insensitive substring filter on item text, re-adding the master items. The filter is
    ''' dropped whenever FillList rebuilds the list.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        Try

            lvwFields.BeginUpdate()

            lvwFields.Items.Clear()

            For Each item In mcolFields

                If item.Text.ContainsCI(txtSearch.Text) Then
                    lvwFields.Items.Add(item)
                End If
            Next

        Catch oExc As Exception

            ShowError(oExc)

        Finally
            lvwFields.EndUpdate()
        End Try

    End Sub

    Private Sub btnAddCode_Click(sender As Object, e As EventArgs) Handles btnAddCode.Click

        ' An empty code marker; the same string serves as name and text.
        Dim text As String = "<@  @>"
        AddElementToWord(sender, text, text)

    End Sub

    Private Sub btnAddCheck_Click(sender As Object, e As EventArgs) Handles btnAddCheck.Click
        ' The markers are inserted in order. If a field is selected, AddElementsToWord applies
        ' only the first one, as a replacement.
        Dim deisderedElements As New List(Of String) From {"<@ If True Then @>", "<@ Else @>", "<@ End If @>"}
        AddElementsToWord(sender, deisderedElements)
    End Sub

    Private Sub btnAddLoop_Click(sender As Object, e As EventArgs) Handles btnAddLoop.Click
        Dim deisderedElements As New List(Of String) From {"<@ For i = 0 To 1 @>", "<@ Next @>"}
        AddElementsToWord(sender, deisderedElements)
    End Sub

    Private Sub btnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click
        ' Falls back to the literal placeholder "TableName" when no sub-table is selected.
        Dim strSubTable As String = If(IsNotEmpty(cboSubTable.SelectedKey), $"{cboSubTable.SelectedKey}", "TableName")
        Dim deisderedElements As New List(Of String) From {$"<@ Table ""{strSubTable}"" Begin @>", "<@ End Table @>"}
        AddElementsToWord(sender, deisderedElements)
    End Sub
    Private Sub lvwFields_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwFields.MouseDoubleClick
        If lvwFields.SelectedItems.Count = 0 Then Return

        Dim sName As ListViewItem = lvwFields.SelectedItems(0)
        ' Example: item "Kunde" with format key "D" selected gives "<Kunde:D>"; with no format key
        ' it gives "<Kunde>".
        Dim fieldName As String = $"<{sName.Name & If(IsNotEmpty(cboFormat.SelectedKey), $":{cboFormat.SelectedKey}", "")}>"
        Dim fieldText As String = $"<{sName.Text & If(IsNotEmpty(cboFormat.SelectedKey), $":{cboFormat.SelectedKey}", "")}>"
        AddElementToWord(sender, fieldName, fieldText)
    End Sub

    Private Sub ctlWord_EA_Changed(ByVal Sender As Object, ByVal e As clRowData.clFieldData) Handles ctlWord.EA_Changed

        RaiseChanged(Sender, "90")

    End Sub
    ''' <summary>
    ''' Selects the list item matching the clicked field's formula. ListView.FindItemWithText
    ''' matches from the start of item text. Any error is swallowed so clicking in the editor is
    ''' never interrupted.
    ''' </summary>
    Private Sub ctlWord_FieldClicked(oField As TXTextControl.TextField) Handles ctlWord.FieldClicked


        Try


            Dim oField_IS_IF As New clWordDocumentField(oField, Nothing, enReportType.enRT_OutputProTemplate)

            Dim strName As String

            strName = oField_IS_IF.Formula

            If IsEmpty(strName) Then Exit Sub

            Dim FoundItem As ListViewItem

            FoundItem = lvwFields.FindItemWithText(strName)

            If Not FoundItem Is Nothing Then

                FoundItem.Selected = True

            End If

        Catch ex As Exception

            SilentlyIgnoreException(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Stops after the first element once the report reports a selected field, so a selection turns
    ''' a multi-part insert into one replacement.
    ''' </summary>
    Private Sub AddElementsToWord(sender As Object, colNames As List(Of String))
        For Each item In colNames
            AddElementToWord(sender, item, item)
            If moWordReport.GetSelectedField IsNot Nothing Then
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' If a field is selected, asks the user and on "Ja" (1000) overwrites its formula, default
    ''' text and name. Otherwise it inserts a new form field followed by a new line. The change
    ''' notification is raised in both branches, even when the user answers "Nein".
    ''' </summary>
    Private Sub AddElementToWord(sender As Object, strName As String, strText As String)
        Dim oField As clWordDocumentField
        Try

            If moWordReport.GetSelectedField IsNot Nothing Then
                oField = moWordReport.GetSelectedField()

                If ShowInfo("Element ändern", "Möchten Sie das aktuell ausgewählte Element ändern?",, , {_Option("Ja", 1000), _Option("Nein", 9000)}) = 1000 Then
                    If oField IsNot Nothing Then
                        oField.Formula = strName
                        oField.Default = strText
                        oField.Name = strName
                    End If
                End If

            Else
                moWordReport.InsertFormField(strText, strName, 0)
                moWordReport.AddNewLine()

            End If

            RaiseChanged(sender, xtbl.RE.TableID)

        Catch oExc As Exception

            ShowError(oExc)

        End Try
    End Sub


End Class
End Namespace
