''' <summary>
''' Shows duplicate record pairs of one table and lets the user merge, eliminate or ignore them. The
''' shared ShowDialog upgrades the stored filter settings if needed, asks which filter line to use,
''' then fills Table and QueryFields before the form opens. On load the duplicate query runs on the
''' async refresh path and binds its result to SearchList. Each selection loads both records into
''' RecordMerge, and saving eliminates one record, optionally writes the merged row, and updates or
''' removes the grid row. With new addresses enabled, rows are address keys and their owning records
''' are resolved and eliminated together.
''' </summary>
Public Class frmDuplikate
    Inherits eAgentur.frmManagedForm

    Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    ''' <summary>
    ''' Filled by ShowDialog from one filter line; the first entry is the two-character table prefix
    ''' itself, which Requery leaves out of its "no duplicates" message.
    ''' </summary>
    Public QueryFields As New List(Of String)
    ''' <summary>
    ''' Set by ShowDialog from the filter line's prefix; read by the query, the merge captions and
    ''' the owner lookup.
    ''' </summary>
    Public Table As mdFieldmap.TableMap.Entry

    Sub New(oDatablock As clDataBlock)
        ' The True flag is handed to the base form; Initialized is set only after the designer
        ' controls exist.
        MyBase.New(oDatablock, True)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Me.Initialized = True
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' MyBase.OnLoad raises Load, so Form_Load starts the refresh before the controls are
        ' translated here.
        MyBase.OnLoad(e)

        eAgentur.mdLocalizer.TranslateControl(Me)
        Me.SetTitle(_T(""))
    End Sub

    Public Shared Sub ShowDialog(DataBlock As clDataBlock, Parent As Form)
        Dim astrFilterFields() As String
        Dim choices() As String
        Dim intDialogResult As Integer

        ' Settings are migrated only in new-address mode: an old filter set is replaced after a
        ' Yes/No prompt (No cancels the whole dialog), and a set lacking a "B0," line gets one
        ' appended.
        If Settings.DBProps.UseNewAddresses.Value Then
            If Settings.DBProps.mstrDeDuplicateFilterFields.Value.StartsWith("10800") Then
                If MessageBox.Show(_T(""), _T(""), MessageBoxButtons.YesNo) = DialogResult.No Then Return
                Settings.DBProps.mstrDeDuplicateFilterFields.Value = "10,B0000,B0870,B0833,B0809,B0804,B0805" & vbCrLf &
                                                                     "50,B0000,B0870,B0809,B0804,B0805" & vbCrLf &
                                                                     "B0,B0870,B0809,B0804,B0805,B0891" & vbCrLf &
                                                                     "B2,B2802,B2805,B2806,B2610,B2650,B26B0" & vbCrLf &
                                                                     "B0,B0870,B0809,B0804,B0805"
            ElseIf Settings.DBProps.mstrDeDuplicateFilterFields.Value.StartsWith("10,B0000") AndAlso Not Settings.DBProps.mstrDeDuplicateFilterFields.Value.Contains("B0,") Then
                Settings.DBProps.mstrDeDuplicateFilterFields.Value &= vbCrLf & "B0,B0870,B0809,B0804,B0805"
            End If
        End If

        ' Each filter line holds a two-character table prefix followed by field codes separated by
        ' commas, semicolons or spaces.
        astrFilterFields = Settings.DBProps.DeDuplicateFilterFields
        ' One button per filter line, labelled with its table's friendly name, plus a cancel entry
        ' appended last.
        choices = Array.ConvertAll(astrFilterFields, Function(f) TableMap(f.Left(2)).FriendlyName).Union({"Abbrechen"}).ToArray
        For zaehl As Integer = 0 To choices.Length - 1
            choices(zaehl) = _T(choices(zaehl))
        Next
        intDialogResult = mdTools.ShowInfo(Parent, _T(""), _T(""), Nothing, Nothing, choices, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information)
        ' The result is 1000 times the one-based button position, so cancel, being last, equals
        ' choices.Length * 1000. For example 3000 passes the check and gives (3000 - 1000) \ 1000
        ' = 2, the third filter line.
        If intDialogResult < 1000 OrElse intDialogResult = choices.Length * 1000 Then Return
        intDialogResult = ((intDialogResult - 1000) \ 1000)

        Dim frm As New eAgentur.frmDuplikate(DataBlock)
        frm.Icon = Drawing.Icon.FromHandle(mimevel.res.Icons.deduplicate_32.GetHicon)
        frm.Table = TableMap(astrFilterFields(intDialogResult).Left(2))
        ' The ignore button only applies to address rows, so it is shown only in new-address mode.
        frm.btnIgnoreDupe.Visible = Settings.DBProps.UseNewAddresses.Value

        frm.QueryFields.AddRange(astrFilterFields(intDialogResult).Split({";", " ", ","}, StringSplitOptions.RemoveEmptyEntries))
        frm.ShowDialogWithPos(Parent)
    End Sub

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Starting the async click runs Requery off the UI thread, which is why Requery marshals
        ' every control change through Invoke.
        cmdRefresh.StartAsyncClick()
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        cmdRefresh.StartAsyncClick()
    End Sub

    Private Sub cmdRefresh_AsyncClick(sender As Object) Handles cmdRefresh.AsyncClick
        Me.Requery()
    End Sub

    Sub Requery()
        ' The progress window is disposed at the end of the Using block whether the query succeeds
        ' or throws.
        Using frmIndeterminatedProgress.ShowProgress(Me)
            Invoke(Sub()
                       Enabled = False
                       cmdSave.Enabled = False
                       btnIgnoreDupe.Enabled = False
                       lblStatus.Text = _T("")
                   End Sub)

            Dim dtData As DataTable = Nothing

            Try
                ' The query is built from QueryFields and Table; the grid's first two columns and
                ' its last column must match what GetKeyFromRow reads.
                dtData = DataBlock.GetDataEngine.GetDataTableFromQuery(clFindRecord.GetDuplicatesQuery(DataBlock, QueryFields, Table, Nothing), True, Nothing, -1)
                Invoke(Sub()
                           lblStatus.Text = _T("")
                           SearchList.DataSource = dtData
                           If dtData.Rows.Count = 0 Then
                               ' Only entries longer than two characters are listed, each as its
                               ' real field name with the code in brackets, so the table prefix is
                               ' skipped.
                               Me.ShowInfo(_T(""),
                                           _T(""), _T("") & vbCrLf & String.Join(", ",
                                                                                QueryFields.ConvertAll(Function(f) If(f.Length = 2, Nothing, FieldMap(f).RealFieldName & "(" & f & ")")
                                                                                                      ).Where(Function(f) f IsNot Nothing).ToArray))
                               ' Loesche bereitgestellte Datenzeile aus Recordmerge. Ds kann durch Änderungen vorhanden sein,
                               ' ist jedoch nicht mehr zu dedubliziereende Adresse
                               Dim rdEmpty As New clRowData(CreateDummyRowIdentifier(DataBlock, xtbl.AD.Table))
                               ' Showing a conflict between two identical empty rows clears
                               ' whatever pair RecordMerge still displayed.
                               RecordMerge.ShowConflict(New clMergeConflict(DataBlock,
                                                                            rdEmpty, rdEmpty,
                                                                            clMergeConflict.enConflictType.enModifiedConcurrently))
                           End If
                           Enabled = True
                       End Sub)

            Catch ex As Exception
                ' Any query failure re-enables the form, reports the error and closes the form.
                Invoke(Sub()
                           Enabled = True
                           lblStatus.Text = _T("")
                           ShowError(ex, Nothing, True)
                           Close()
                       End Sub)
            End Try
        End Using
    End Sub

    Private Sub SearchList_SelectionChanged(sender As Object, e As EventArgs) Handles SearchList.SelectionChanged
        ' Nothing comes back for no selection or an empty key column, which disables saving and
        ' ignoring.
        Dim astrKey() As String = GetKeyFromRow(SearchList.SelectedRow)
        If astrKey Is Nothing Then
            cmdSave.Enabled = False
            btnIgnoreDupe.Enabled = False
            lblStatus.Text = "<keine Duplikate vorhanden>"
            Exit Sub
        End If

        Dim strRecordKeyA As String = astrKey(0)
        Dim strRecordKeyB As String = astrKey(1)
        Dim strRecordType As String = astrKey(2)

        Dim rdOldData As clRowData
        Dim rdNewData As clRowData
        Dim strLocalRecordKey As String = ""
        Dim strServerRecordKey As String = ""

        Dim TableLocal As mdFieldmap.TableMap.Entry = Table

        ' In new-address mode (except for the KV table) both keys are address keys, so the rows
        ' are read from the AD table and each owning record's key is looked up for the captions.
        If Settings.DBProps.UseNewAddresses.Value AndAlso Not Table Is xtbl.KV.Table Then
            TableLocal = xtbl.AD.Table
            rdOldData = DataBlock.QueryRow(New clRowIdentifier(strRecordKeyA, strRecordType, xtbl.AD.Table), False)
            rdNewData = DataBlock.QueryRow(New clRowIdentifier(strRecordKeyB, strRecordType, xtbl.AD.Table), False)

            strLocalRecordKey = GetOwningRecordByAddressId(strRecordKeyA)?.Identifier?.Key
            strServerRecordKey = GetOwningRecordByAddressId(strRecordKeyB)?.Identifier?.Key
        Else
            rdOldData = DataBlock.QueryRow(New clRowIdentifier(strRecordKeyA, strRecordType, Table), False)
            rdNewData = DataBlock.QueryRow(New clRowIdentifier(strRecordKeyB, strRecordType, Table), False)
            strLocalRecordKey = strRecordKeyA
            strServerRecordKey = strRecordKeyB
        End If

        ' If either record can no longer be read as ready, the list is stale, so an error is shown
        ' and the query is rerun.
        If rdOldData.Status <> clRowData.enRowStatus.enReady OrElse rdNewData.Status <> clRowData.enRowStatus.enReady Then
            ShowError(_T(""))
            cmdRefresh.StartAsyncClick()
            Exit Sub
        End If
        Dim mc As New clMergeConflict(DataBlock, rdOldData, rdNewData, clMergeConflict.enConflictType.enMergeForDataAcquisition)

        ' Identifiers always use Table, while captions join the table actually read with the owner
        ' key. For example address keys A and B owned by K1 and K2 give "<address table> A /
        ' <table> K1"; without an owner only "<address table> A" is shown.
        RecordMerge.ShowRecordIdentifierLeft = New clRowIdentifier(strLocalRecordKey, Table.DefaultOwner, Table)
        RecordMerge.LocalCaption = _T(TableLocal.FriendlyName) & " " & strRecordKeyA &
                                   If(Not String.IsNullOrEmpty(strLocalRecordKey),
                                      " / " & _T(Table.FriendlyName) & " " & strLocalRecordKey,
                                      "")
        RecordMerge.ShowRecordIdentifierRight = New clRowIdentifier(strServerRecordKey, Table.DefaultOwner, Table)
        RecordMerge.ServerCaption = _T(TableLocal.FriendlyName) & " " & strRecordKeyB &
                                    If(Not String.IsNullOrEmpty(strServerRecordKey),
                                       " / " & _T(Table.FriendlyName) & " " & strServerRecordKey,
                                       "")

        ' Only fields that are not special are counted; a count of zero adds a translated note to
        ' the status line.
        Dim intDiffCount As Integer = rdOldData.Diff(rdNewData, False).Fields.ToArray.Where(Function(x) Not x.IsSpecialField).Count
        lblStatus.Text = RecordMerge.LocalCaption & " - " & RecordMerge.ServerCaption &
                         If(intDiffCount = 0,
                            _T(""),
                            "")
        RecordMerge.ShowConflict(mc)

        cmdSave.Enabled = True
        btnIgnoreDupe.Enabled = True
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        ' The form stays disabled until the save finishes; it is re-enabled there, or by the
        ' refresh when the grid is empty.
        Enabled = False
        cmdSave.StartAsyncClick()
    End Sub

    Private Sub cmdSave_AsyncClick(sender As Object) Handles cmdSave.AsyncClick
        ' The merge result is read before any elimination so the merged row is kept even after
        ' records change.
        Dim mr As clMergeConflict.MergeResult = RecordMerge.GetResult
        Dim strNewKey As String = Nothing

        Try
            ' Wurde der alte Datensatz überschrieben (also aufgelöst) oder nicht
            Select Case mr.Winner
                ' In the branches below, the record passed first to the elimination call is the
                ' one whose key is returned; for local or merge wins that is the server-side
                ' record.
                Case clMergeConflict.enConflictWinner.enLocal, clMergeConflict.enConflictWinner.enMerge
                    If Settings.DBProps.UseNewAddresses.Value Then
                        strNewKey = KillAddressOwnerRecord(RecordMerge.Conflict.ServerData,
                                                           RecordMerge.Conflict.LocalData)
                    Else
                        ' Without new addresses the key is set only when elimination reports
                        ' success, so a failure leaves strNewKey empty and skips both the merge
                        ' write and the grid update.
                        If clDataEngine.EliminateRecord(DataBlock, RecordMerge.Conflict.ServerData, RecordMerge.Conflict.LocalData) = clDataEngine.enDataChangeResult.enDataChangeOK Then
                            strNewKey = RecordMerge.Conflict.ServerData.Key
                        End If
                    End If

                Case clMergeConflict.enConflictWinner.enServer
                    If Settings.DBProps.UseNewAddresses.Value Then
                        strNewKey = KillAddressOwnerRecord(RecordMerge.Conflict.LocalData,
                                                           RecordMerge.Conflict.ServerData)
                    Else
                        If clDataEngine.EliminateRecord(DataBlock, RecordMerge.Conflict.LocalData, RecordMerge.Conflict.ServerData) = clDataEngine.enDataChangeResult.enDataChangeOK Then
                            strNewKey = RecordMerge.Conflict.ServerData.Key
                        End If
                    End If
            End Select

            ' Wurde Datensatz nicht aufgelöst, intentionell oder wegen Löschfehler, und wurden Daten gemischt => merge
            If IsNotEmpty(strNewKey) AndAlso mr.Winner = clMergeConflict.enConflictWinner.enMerge Then
                ' The change is tagged with the user ID plus "deduplicate;merge".
                clDataEngine.UpdateData(DataBlock, mr.Row, User.UserID & ";deduplicate;merge")
            End If

            Invoke(Sub()
                       If IsNotEmpty(strNewKey) Then
                           Dim astrIDs() As String = GetKeyFromRow(SearchList.SelectedRow)
                           ' With no second group key the pair is resolved and its row is dropped.
                           If String.IsNullOrEmpty(astrIDs(3)) Then
                               SearchList.Rows.Remove(SearchList.SelectedRow)
                           Else
                               ' remove the merged key from the group
                               Dim aliGroup As New List(Of String)
                               ' The last column holds the group's keys joined by "|"; the
                               ' resolved key is taken out and the list written back, so the row
                               ' then offers the next pair.
                               aliGroup.AddRange(MakeText(SearchList.SelectedRow.Cells(SearchList.ColumnCount - 1).Value).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries))
                               If strNewKey = astrIDs(0) Then
                                   ' When the row's own key in column 0 was resolved, the second
                                   ' group key takes its place and leaves the list.
                                   SearchList.SelectedRow.Cells(0).Value = astrIDs(3)
                                   aliGroup.Remove(astrIDs(3))
                               Else
                                   aliGroup.RemoveAll(Function(x) strNewKey = x)
                               End If
                               SearchList.SelectedRow.Cells(SearchList.ColumnCount - 1).Value = String.Join("|", aliGroup.ToArray)
                           End If

                           ' Called directly so RecordMerge and the buttons reflect the updated
                           ' row or the new selection.
                           SearchList_SelectionChanged(Nothing, Nothing)
                       End If
                       If SearchList.Rows.Count = 0 Then
                           ' An emptied grid triggers a new query instead of re-enabling the form;
                           ' the refresh re-enables it.
                           cmdRefresh.StartAsyncClick()
                       Else
                           Enabled = True
                       End If
                   End Sub)
        Catch ex As Exception
            ShowError(ex, _T(""), True)
        End Try
    End Sub


    ''' <summary>
    ''' Liefet die gesplittete Zeile einer Duplikatsgruppe zurück.
    ''' </summary>
    ''' <returns>String(0)=Datensatzschlüssel; String(1)=erster Schlüssel der Gruppe; String(2)=Datensatztyp; String(3)=zweiter Schlüssel der Gruppe</returns>
    Private Function GetKeyFromRow(oRow As DataGridViewRow) As String()
        ' Returns four entries: column 0, the first and second keys of the last column's "|" list
        ' (second empty if absent), and column 1 as the record type.
        If oRow Is Nothing Then Return Nothing

        Dim RowKeys() As String = MakeText(oRow.Cells(SearchList.Columns.Count - 1).Value).Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
        If RowKeys.Length = 0 Then
            Return Nothing
        Else
            Return {MakeText(oRow.Cells(0).Value), RowKeys(0), MakeText(oRow.Cells(1).Value), If(RowKeys.Length > 1, RowKeys(1), String.Empty)}
        End If
    End Function

    Private Function KillAddressOwnerRecord(rdOldData As clRowData, rdNewData As clRowData) As String
        ' For the KU, BE and ID tables the rows are addresses whose owners must be eliminated too;
        ' both owners are looked up first, by the original address keys.
        If IsOneOf(Table, xtbl.KU.Table, xtbl.BE.Table, xtbl.ID.Table) Then
            Dim rdOldOwner As clRowData = GetOwningRecordByAddressId(rdOldData.Key)
            Dim rdNewOwner As clRowData = GetOwningRecordByAddressId(rdNewData.Key)

            Dim resChangeResult As clDataEngine.enDataChangeResult = clDataEngine.enDataChangeResult.enDataChangeOK
            ' When both sides are the same address only the owners are merged, so the address
            ' elimination is skipped and counts as successful.
            If rdOldData.Identifier.FullID <> rdNewData.Identifier.FullID Then
                resChangeResult = clDataEngine.EliminateRecord(DataBlock, rdOldData, rdNewData)
            End If

            If resChangeResult = clDataEngine.enDataChangeResult.enDataChangeOK Then
                resChangeResult = clDataEngine.EliminateRecord(DataBlock, rdOldOwner, rdNewOwner)
                ' A failed owner elimination is only reported; the old address key is still
                ' returned.
                If resChangeResult <> clDataEngine.enDataChangeResult.enDataChangeOK Then
                    ShowInfo(_T(""),
                             _T(""))
                End If
            Else
                ShowInfo(_T(""),
                         _T(""))
            End If

            ' In this branch the old key is returned even when an elimination failed, so the
            ' caller updates the grid regardless.
            Return rdOldData.Key

        ElseIf IsOneOf(Table, xtbl.AD.Table) Then
            ' For the AD table itself one extended elimination suffices, and its error text is
            ' shown on failure.
            Dim res As clDataEngine.clDataChangeResult = clDataEngine.EliminateRecordEx(DataBlock, rdOldData, rdNewData)
            If res.ChangeResult = clDataEngine.enDataChangeResult.enDataChangeOK Then Return rdOldData.Key
            ShowInfo(_T(""),
                     _TF("Der Datensatz zu der aufzulösenden Adresse konnte nicht aufgelöst werden: {0}",
                         res.ErrorMessage))

        End If

        ' Other tables and a failed AD elimination return Nothing, leaving the grid untouched.
        Return Nothing
    End Function

    Private Function GetOwningRecordByAddressId(strAddressID As String) As clRowData
        ' The query matches the field named by Table.TableID plus "6B0" against the address key;
        ' only the first matching row is used.
        Dim sqlb As New clSQLQueryNew({New clRowData.clFieldData(Table.TableID & "6B0", strAddressID)})
        Dim dt As DataTable = DataBlock.ExecLayer.ExecuteDataTable(sqlb.GetSQL, Nothing)

        If dt.Rows.Count > 0 Then
            Return New clRowData(dt.Rows(0))
        Else
            Return Nothing
        End If
    End Function

    Private Sub btnIgnoreDupe_Click(sender As Object, e As EventArgs) Handles btnIgnoreDupe.Click
        ' Only the row's own key (column 0) and type are used; the second record of the pair is
        ' left unchanged.
        Dim astrKey As String() = GetKeyFromRow(SearchList.SelectedRow)
        Dim strRecordKeyA As String = astrKey(0)
        Dim strRecordType As String = astrKey(2)

        Dim rd As clRowData = DataBlock.QueryRow(New clRowIdentifier(strRecordKeyA, strRecordType, xtbl.AD.Table), False)

        ' The flag field is set on the address record and saved before the list is queried again.
        rd.SetFieldData("B0899", True, False)
        rd.Save(DataBlock)

        cmdRefresh.StartAsyncClick()
    End Sub

End Class
