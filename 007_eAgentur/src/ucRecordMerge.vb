''' <summary>
''' Zeigt zwei Stände eines Datensatzes (links lokal, rechts Server bzw. Duplikat) Feld für Feld
''' nebeneinander. Gewinnt eine Seite ganz oder wird gemischt: ein Klick auf einen Wert übernimmt
''' ihn in die Ergebnisspalte, die bei EditResultEnables auch frei bearbeitet werden kann.
''' </summary>
Public Class ucRecordMerge

    ''' <summary>
    ''' Grid column indexes: field name, left value, right value, result. Captions, ReadOnly and the
    ''' click handlers address the columns by these numbers, so the grid's column order must match
    ''' them.
    ''' </summary>
    Private Const cnColField As Integer = 0
    Private Const cnColLocal As Integer = 1
    Private Const cnColServer As Integer = 2
    Private Const cnColResult As Integer = 3

    ''' <summary>
    ''' moResult maps each field shown in the grid to the value currently chosen for it.
    ''' ShowConflict fills it with the left values, cell clicks and edits replace entries, and
    ''' GetResult writes all entries onto a clone of the left record when merging.
    ''' </summary>
    Private moConflict As clMergeConflict
    Private ReadOnly moResult As New Dictionary(Of mdFieldmap.FieldMap.Entry, Object)

    Public Property ShowRecordIdentifierLeft As clRowIdentifier
    Public Property ShowRecordIdentifierRight As clRowIdentifier

    Public ReadOnly Property Conflict As clMergeConflict
        Get
            Return moConflict
        End Get
    End Property

    Public Property LocalCaption As String
        Get
            Return optLocal.Text
        End Get
        Set(value As String)
            optLocal.Text = value
            ' The caption names both the option button and the matching grid column, so the two
            ' always read the same.
            gridFields.Columns(cnColLocal).HeaderText = value
        End Set
    End Property

    Public Property ServerCaption As String
        Get
            Return optServer.Text
        End Get
        Set(value As String)
            optServer.Text = value
            gridFields.Columns(cnColServer).HeaderText = value
        End Set
    End Property

    ''' <summary>Die linke (lokale) Seite gewinnt.</summary>
    Public Property Local As Boolean
        Get
            Return optLocal.Checked
        End Get
        Set(value As Boolean)
            optLocal.Checked = value
        End Set
    End Property

    ''' <summary>Die rechte (Server-)Seite gewinnt.</summary>
    Public Property Server As Boolean
        Get
            Return optServer.Checked
        End Get
        Set(value As Boolean)
            optServer.Checked = value
        End Set
    End Property

    ''' <summary>Das Ergebnis wird aus beiden Seiten gemischt.</summary>
    Public Property Merge As Boolean
        Get
            Return optMerge.Checked
        End Get
        Set(value As Boolean)
            optMerge.Checked = value
        End Set
    End Property

    Public Property SelectRecordButtonsVisible As Boolean
        Get
            Return btnShowLeft.Visible
        End Get
        Set(value As Boolean)
            btnShowLeft.Visible = value
            btnShowRight.Visible = value
        End Set
    End Property

    ''' <summary>Die Ergebnisspalte kann frei bearbeitet werden.</summary>
    Public Property EditResultEnables As Boolean
        Get
            ' The result column is editable exactly when it is not ReadOnly.
            Return Not gridFields.Columns(cnColResult).ReadOnly
        End Get
        Set(value As Boolean)
            gridFields.Columns(cnColResult).ReadOnly = Not value
        End Set
    End Property

    ''' <summary>Zeigt die Felder, in denen sich die beiden Stände unterscheiden; das Ergebnis beginnt mit dem linken Stand.</summary>
    Public Sub ShowConflict(oConflict As clMergeConflict)
        moConflict = oConflict
        moResult.Clear()
        gridFields.Rows.Clear()
        ' With Nothing, the grid and the result map stay empty and Conflict returns Nothing.
        If oConflict Is Nothing Then Return
        ' The union also covers fields present in only one of the two records, and each field is
        ' visited once.
        For Each oField As mdFieldmap.FieldMap.Entry In oConflict.LocalData.Fields.Union(oConflict.ServerData.Fields)
            If oField.IsSpecialField Then Continue For
            Dim oLocal = oConflict.LocalData.FieldData(oField)
            Dim oServer = oConflict.ServerData.FieldData(oField)
            ' Fields whose ValueString is equal on both sides are skipped, so the grid and
            ' moResult hold only the differences. Special fields are never compared.
            If oLocal.ValueString = oServer.ValueString Then Continue For
            ' The result starts with the left value, matching the fourth grid cell filled with the
            ' left formatted text.
            moResult(oField) = oLocal.Value
            Dim nRow = gridFields.Rows.Add(_T(oField.FriendlyName), oLocal.FormattedText, oServer.FormattedText, oLocal.FormattedText)
            ' The row's Tag holds the field entry, which lets the click and edit handlers find the
            ' field for a row.
            gridFields.Rows(nRow).Tag = oField
        Next
    End Sub

    ''' <summary>Gewinner und der zu schreibende Datensatz: die gewählte Seite oder der linke Stand mit den Werten der Ergebnisspalte.</summary>
    Public Function GetResult() As clMergeConflict.MergeResult
        ' The right side is checked first. Any state other than right or merge, including no
        ' option checked, returns the left record unchanged.
        If optServer.Checked Then Return New clMergeConflict.MergeResult(clMergeConflict.enConflictWinner.enServer, moConflict.ServerData)
        If Not optMerge.Checked Then Return New clMergeConflict.MergeResult(clMergeConflict.enConflictWinner.enLocal, moConflict.LocalData)
        ' Writes onto the clone rather than onto LocalData, and only fields listed in moResult are
        ' overwritten.
        Dim oRow As clRowData = moConflict.LocalData.Clone
        For Each oEntry In moResult
            oRow.SetFieldData(oEntry.Key, oEntry.Value)
        Next
        Return New clMergeConflict.MergeResult(clMergeConflict.enConflictWinner.enMerge, oRow)
    End Function

    Private Sub gridFields_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles gridFields.CellClick
        ' Ignores the header row (index -1) and clicks on the field-name and result columns.
        If e.RowIndex < 0 OrElse Not (e.ColumnIndex = cnColLocal OrElse e.ColumnIndex = cnColServer) Then Return
        Dim oField = CType(gridFields.Rows(e.RowIndex).Tag, mdFieldmap.FieldMap.Entry)
        Dim oSource As clRowData = If(e.ColumnIndex = cnColLocal, moConflict.LocalData, moConflict.ServerData)
        moResult(oField) = oSource.FieldData(oField).Value
        ' moResult receives the raw Value from the clicked side, while the result cell only shows
        ' a copy of that side's formatted text.
        gridFields.Rows(e.RowIndex).Cells(cnColResult).Value = gridFields.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
        ' Any single pick switches the winner to merge, so GetResult uses moResult instead of one
        ' whole side.
        optMerge.Checked = True
    End Sub

    Private Sub gridFields_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles gridFields.CellEndEdit
        If e.RowIndex < 0 OrElse e.ColumnIndex <> cnColResult Then Return
        ' A typed value is stored as the text returned by MakeText, not as the field's original
        ' value type, and that string is what GetResult writes into the merged record.
        moResult(CType(gridFields.Rows(e.RowIndex).Tag, mdFieldmap.FieldMap.Entry)) = MakeText(gridFields.Rows(e.RowIndex).Cells(cnColResult).Value)
        optMerge.Checked = True
    End Sub

    Private Sub btnShow_Click(sender As Object, e As EventArgs) Handles btnShowLeft.Click, btnShowRight.Click
        Dim oRI = If(sender Is btnShowLeft, ShowRecordIdentifierLeft, ShowRecordIdentifierRight)
        ' With no identifier, or one whose key is empty, the click does nothing.
        If oRI Is Nothing OrElse IsEmpty(oRI.Key) Then Return
        Try
            ' Errors raised while selecting the record in the data explorer are shown to the user
            ' and not rethrown.
            GetRunningMainForm().mctrDataExplorer.SelectItem(oRI, False)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class
