Imports Mimevel.Types
Imports Mimevel.Controls

Public Class frmFieldMappingDialog

    ''' <summary>
    ''' Restricts the table combo to these table IDs. When the list is empty, every table in
    ''' TableMap is offered except the one with ID "0Z".
    ''' </summary>
    Public Property AllowedTables As New List(Of mdFieldmap.TableMap.Entry)

    ''' <summary>
    ''' Parsed from the text passed to the constructor and used to fill the mapping grid on load.
    ''' The OK handler rebuilds it from the grid rows, so callers read it after the dialog returns
    ''' OK.
    ''' </summary>
    Public CustomFieldMapping As New clCustomFieldMapping

    Public Sub New()
        InitializeComponent()
        Initialized = True
    End Sub

    Public Sub New(DataBlock As clDataBlock, strMapping As String)

        MyBase.New(DataBlock, False)

        ' The parsed mapping is only read later in OnLoad, so parsing before InitializeComponent
        ' is enough.
        CustomFieldMapping = clCustomFieldMapping.FromText(strMapping)

        InitializeComponent()

        btnInsertAfter.Image = IconStore.GetImage("add", 16, clIconStore.enIconState.NormalIcon)
        btnDelete.Image = IconStore.GetImage("delete", 16, clIconStore.enIconState.NormalIcon)

        Initialized = True

    End Sub

    ''' <summary>
    '''  Initialisierung und so...
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnLoad(e As EventArgs)

        MyBase.OnLoad(e)

        Call TranslateControl(Me)

        Call SetTitle("Feld Zuordnung")
        Me.Icon = IconStore.GetImageAsIcon("change", 16)

        ' Links the search box to the available-fields grid so typing in the box filters that
        ' grid.
        dgvAvailableFields.SearchTextBoxControl = textSearchAvailableFields

        FillTableCombo()

        ' Each saved field becomes one row of field ID, display name and custom name, in table
        ' order and then field order.
        For Each oTable In CustomFieldMapping.Tables
            For Each oField In oTable.FieldMapping
                ' A field ID that FieldMap does not contain still gets a row, with a placeholder
                ' text in place of its display name.
                Call dgvFieldMappings.Rows.Add(New Object() {oField.FieldID, If(FieldMap.ContainsKey(oField.FieldID), FieldMap(oField.FieldID).FriendlyName, _T("<Feld nicht in Fieldmap>", Nothing)), oField.CustomName})
            Next
        Next

        'Sicherstellen, dass die Spalten groß genug dimensioniert werden. Worin liegen hier nun die Ursachen...?
        dgvAvailableFields.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        dgvAvailableFields.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    ''' <summary>
    ''' Wird angestoßen, wenn der Benutzer auf OK klickt
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        ' Starts from an empty mapping because the grid rows are the only source for the result.
        CustomFieldMapping = New clCustomFieldMapping

        For Each oRow As DataGridViewRow In dgvFieldMappings.Rows
            Dim strFieldID = oRow.Cells(Me.FieldID.Index).Value.ToString
            Dim oFieldMap = FieldMap(strFieldID)

            ' A blank custom name on any row stops the loop before DialogResult is set, so the
            ' dialog stays open.
            If IsEmpty(oRow.Cells(Me.FieldMapping.Index).Value.ToString) = True Then
                ShowInfo(_T("Konfiguration nicht korrekt.", Nothing), _T("Es müssen die Namen für alle ausgewählten Felder gesetzt sein. Die Konfiguration kann so nicht übernommen werden.", Nothing), Nothing, Nothing, Nothing)
                Exit Sub
            End If

            ' GetTable groups the fields under the table ID that FieldMap gives for each field, in
            ' grid row order.
            CustomFieldMapping.GetTable(oFieldMap.TableID).FieldMapping.Add(New clCustomFieldMapping.MappingField(oFieldMap.FieldID, oRow.Cells(Me.FieldMapping.Index).Value.ToString))
        Next

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnInsert_Click(sender As Object, e As EventArgs) Handles btnInsertAfter.Click
        Call InsertSelectedPart()
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Call DeleteSelectedPart()
    End Sub

    Private Sub dgvFieldMappings_SelectionChanged(sender As Object, e As EventArgs) Handles dgvFieldMappings.SelectionChanged
        btnDelete.Enabled = dgvFieldMappings.SelectedRows.Count > 0

        ' Moves the current cell to the first selected row so that keyboard navigation starts from
        ' the selection.
        If dgvFieldMappings.SelectedRows.Count > 0 Then dgvFieldMappings.CurrentCell = dgvFieldMappings.SelectedRows.Item(0).Cells(0)
    End Sub

    Private Sub dgvAvailableFields_CellDoubleClick(sender As Object, e As MouseEventArgs) Handles dgvAvailableFields.MouseDoubleClick
        Call InsertSelectedPart()
    End Sub

    ''' <summary>
    ''' Copies the selected available field into the mapping grid with an empty custom name. It
    ''' refuses a field ID that is already mapped, and it removes the field from the available list
    ''' so the field cannot be picked twice.
    ''' </summary>
    Private Sub InsertSelectedPart()
        Dim row As DataGridViewCellCollection = dgvAvailableFields.SelectedRow.Cells

        For Each oRow As DataGridViewRow In dgvFieldMappings.Rows
            If MakeText(oRow.Cells(0).Value).Equals(row(0).Value) Then
                ShowInfo(_T("Aktion nicht möglich", Nothing), _T("Feld ist schon in der Mapping-Liste enthalten.", Nothing), Nothing, Nothing, Nothing)
                Exit Sub
            End If
        Next

        ' Rows.Add returns the new row's index, which is then used to select only that row.
        Dim intIndex As Integer = dgvFieldMappings.Rows.Add(New Object() {row(0).Value, row(1).Value, ""})
        dgvFieldMappings.ClearSelection()
        dgvFieldMappings.Rows(intIndex).Selected = True
        dgvAvailableFields.Rows.Remove(dgvAvailableFields.SelectedRow)
    End Sub

    Private Sub dgvFieldMappings_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvFieldMappings.CellClick
        ' A click on the column header gives a row index of -1, which is ignored here.
        If e.RowIndex < 0 Then Exit Sub

        If (e.ColumnIndex = Me.FieldRemove.Index) Then
            ' DeleteSelectedPart works on the selected row, so the clicked row must be selected
            ' first.
            Call SetSelectedRow(e.RowIndex)
            Call DeleteSelectedPart()
        ElseIf (e.ColumnIndex = Me.FieldMapping.Index) Then
            dgvFieldMappings.BeginEdit(True)
        End If
    End Sub

    Private Sub DeleteSelectedPart()
        Dim row As DataGridViewCellCollection = dgvFieldMappings.SelectedRow.Cells

        ' Returns the field to the available list by appending it to the bound DataTable, at the
        ' end rather than in sorted order.
        CType(dgvAvailableFields.DataSource, DataTable).Rows.Add(New Object() {row(0).Value, row(1).Value})
        dgvFieldMappings.Rows.Remove(dgvFieldMappings.SelectedRows.Item(0))
    End Sub

    Private Sub SetSelectedRow(rowIndex As Integer)
        dgvFieldMappings.ClearSelection()
        dgvFieldMappings.Rows(rowIndex).Selected = True
    End Sub

    Private Sub FillTableCombo()

        Dim oTables As mdFieldmap.TableMap.Entry()


        If AllowedTables.Count > 0 Then

            oTables = (From oTable In TableMap.Values Where oTable.TableID.IsAnyOf(AllowedTables.Select(Function(oAllowedTable) oAllowedTable.TableID).ToArray)).ToArray

        Else

            oTables = (From oTable In TableMap.Values Where oTable.TableID <> "0Z").ToArray

        End If

        ' Holds one row per table and four columns, indexed 0 to 3. Example: three tables give New
        ' String(2, 3), and only columns 0 to 2 are filled.
        Dim arrTables = New String(oTables.Length - 1, 3) {}

        Dim intTableCount As Integer = 0

        ' Tables are sorted by display name. The table ID goes into columns 0 and 1 and the name
        ' into column 2.
        For Each oTableEntry In oTables.OrderBy(Function(oEntry) oEntry.FriendlyName)
            arrTables(intTableCount, 0) = oTableEntry.TableID
            arrTables(intTableCount, 1) = oTableEntry.TableID
            arrTables(intTableCount, 2) = oTableEntry.FriendlyName

            intTableCount += 1

        Next


        Tables.LoadWithArray(arrTables, False, Nothing)

    End Sub


    ''' <summary>
    ''' Builds a new two-column DataTable for the available grid. A Nothing table gives an empty
    ''' list.
    ''' </summary>
    Private Sub FillFields(oTable As mdFieldmap.TableMap.Entry)

        Dim dtMappingFields As New DataTable
        dtMappingFields.Columns.Add("FieldID")
        dtMappingFields.Columns.Add("Bezeichner")

        If oTable IsNot Nothing Then
            'Die FieldIDs der bereits selektierten Tabellen ermitteln
            Dim lstExistingFieldIDs As New List(Of String)
            ' Collects the field IDs that are already mapped so that the list below leaves them
            ' out.
            For Each oMapTable As DataGridViewRow In dgvFieldMappings.Rows
                Call lstExistingFieldIDs.Add(oMapTable.Cells(FieldID.Index).Value.ToString)
            Next

            For Each oField In oTable.Fields
                If Not lstExistingFieldIDs.Contains(oField.FieldID) Then
                    dtMappingFields.Rows.Add(oField.FieldID, oField.FriendlyName)
                End If
            Next
        End If

        ' Replacing the data source also replaces the DataTable that DeleteSelectedPart appends
        ' returned fields to.
        dgvAvailableFields.DataSource = dtMappingFields

    End Sub

    Private Sub Tables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tables.SelectedIndexChanged
        Dim strSelectedTableID As String = Tables.SelectedId.Key

        ' A selected key that TableMap does not contain clears the available list.
        If TableMap.ContainsKey(strSelectedTableID) Then
            Call FillFields(TableMap(strSelectedTableID))
        Else
            Call FillFields(Nothing)
        End If

    End Sub
End Class
