' Provides the foreign trade statistics (AWS) reporting frame: menu handlers for access data, for
' creating missing reports and for fetching report values, plus a custom table import. The value
' fetch reads report rows (ML) under the current header row (Q3), either all of them or a user
' selection. It queries their values into a cloned data block and bulk-saves the result.
' ImportTable gives each imported row an MD key before handing the table to clImport, all inside
' one transaction.
Imports eAgentur.xtbl

Public Class frmFrameMeldungBbkAWS
    Inherits frmFrameMeldungen

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The base constructor receives this frame's names, and Initialized is set before Init runs.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock, "Main_MeldungenBbkAWS", "BBk_AWS", "AWS")
        Me.SetTitle(_T("Außenwirtschaftsstatistik (AWS)", Nothing))

        CloseOnEscape = False

        Me.Initialized = True

        Init(Nothing)
    End Sub
    ''' <summary>
    ''' Gets the form through the shared singleton helper, passing the data block as the only
    ''' constructor argument.
    ''' </summary>
    Public Shared Function GetInstance(Optional ByVal DataBlock As clDataBlock = Nothing) As frmFrameMeldungBbkAWS
        Return DirectCast(GetSingletonFormInstance(GetType(frmFrameMeldungBbkAWS), New Object() {DataBlock}, False), frmFrameMeldungBbkAWS)
    End Function

#End Region

    <Obsolete("mnuReportingConfigAccessDataAPI verwenden")>
    Public Sub mnuZugangsdatenBbk(ByVal sender As System.Object)
        ' Obsolete entry point that forwards to the new handler only when the user holds that
        ' handler's right.
        If mdGlobals.RightsManager.CheckRight("mnuReportingConfigAccessDataAPI", "") Then
            mnuReportingConfigAccessDataAPI(sender)
        End If
    End Sub

    Public Overrides Sub mnuReportingConfigAccessDataAPI(ByVal sender As System.Object)

        'ZB/InvV
        Dim frmDlg = New frmBbkKonfigurationDialog(clFileTransmission.enTransmissionType.enBbKAWS)
        frmDlg.ShowDialog()
    End Sub

    Public Sub mnuWerteAbfragen(ByVal sender As System.Object)
        Dim tab = DataExplorer.ActiveTab
        ' Values can only be fetched while one of the two AWS report detail tabs is the active
        ' inner tab.
        If Not tab?.ActiveDataPane?.ActiveTab?.Name.IsAnyOf("TabMeldungAWSDetails", "TabMeldungAWSBestandteile") Then
            ShowHint(_T("Die Werte können nur in den Reitern ""Meldungen, Details"" und ""Meldungen, Allgemein"" abgefragt werden."))
            Return
        End If
        ' The buttons return 1000 (all reports), 2000 (a chosen selection) or 3000 (cancel).
        Dim nAuswahl As Integer = ShowInfo(_T("Werte abrufen"),
                        _T("Sollen die Werte abgefragt werden?" & vbNewLine &
                           "Bestehende Werte werden überschrieben."),
                        Nothing, Nothing, _T("Ja") & "|1000",
                          _T("Ja (Auswahl)") & "|2000",
                          _T("Nein") & "|3000")
        If nAuswahl = 3000 Then Return

        ' Unsaved edits in the explorer go through the selection-change notification first, so
        ' they are dealt with before the values are overwritten.
        If DataExplorer.Dirty Then DataExplorer.NotifyBeforeSelChange()

        Dim rowMK = DataBlock.Rows(MK.Table)
        ' Values are queried and saved in a clone of the data block with unique IDs, not in the
        ' block the explorer shows.
        Dim dbMeld = DataBlock.Clone("frmFrameMeldung:muWerteAbfragen", clDataBlock.enCloneFlags.UniqueIDs)
        Dim rowKopf = DataBlock.GetRow("Q3")

        ' The base query selects every ML field for all reports whose Q06Q3 link equals the header
        ' key; the method stops if there are none.
        Dim qry As New clSQLQueryNew(ML.Table)
        qry.Fields.AddRange(ML.Table.Fields)
        qry.Where.AddSimplePart("Q06Q3", rowKopf.Key)
        Dim rows = qry.GetRowDataList(DataBlock).ToArray
        If rows Is Nothing OrElse rows.Length = 0 Then Return
        ' In the selection case, the user picks rows from a multi-value box. Their identifiers are
        ' OR-combined and added to the same query, so it returns only the chosen reports that also
        ' belong to this header.
        If nAuswahl = 2000 Then
            'MLs anhand der Selektion mitgeben
            rows = clReporting.GetMultiValueBoxForReports(DataBlock, rowMK)
            If rows Is Nothing OrElse rows.Length = 0 Then Exit Sub
            Dim ris As New List(Of clRowIdentifier)
            ris.AddRange(rows.Select(Function(row) row.Identifier))
            Dim oOrCondition As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            For Each ri As clRowIdentifier In ris
                oOrCondition.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(ri))
            Next
            qry.Where.Parts.Add(oOrCondition)
        End If

        Dim rowsML = qry.GetRows(dbMeld)

        ' The progress range allows ten steps per report; QueryValues collects its changes into
        ' the bulk object and does not save them itself.
        Using oProgress As New clProgressCallback(rowsML.Count * 10)
            oProgress.ShowDialog()
            oProgress.Start()
            oProgress.SubMessage = _T("Werte abrufen")
            Dim bulk As New clRowObjectsBulk
            clReportingBBkAWS.QueryValues(dbMeld, oProgress, bulk, rowKopf, rowsML)
            ' After a user cancel, the partial changes are saved only on confirmation. The count
            ' shown is the updated rows plus the rows to be added.
            If oProgress.UserTerminated Then
                If ShowInfo(_T("Aktion abgebrochen"),
                            _T("Sollen die aktualisierten Werte trotz Benutzerabbruch gespeichert werden ?"),
                            _TF("Betroffene Datensätze: {0}", bulk.UpdateList.Count + bulk.AddNewList.Count),
                            Nothing, _T("Ja") & "|1000",
                              _T("Nein") & "|2000") = 1000 Then
                    bulk.Save(dbMeld,, , True)
                End If
            Else
                bulk.Save(dbMeld,, , True)
            End If
        End Using
        ' The explorer item is reselected so that the saved values show up.
        DataExplorer.ReselectItem()
        ShowInfo(_T("Werte abrufen"), _T("Die Werte wurden erfolgreich abgerufen."))


    End Sub

    'wird aufgerufen: Anlegen benötigter Meldungen
    Public Overrides Sub mnuReportingConfigReportsUpdateReports(ByVal sender As System.Object)
        'Position in Tab Meldungen anlegen
        If Not MakeText(DataExplorer.ActiveTab?.SelectedItem?.TableID) = "Q3" Then
            ShowHint(_T("Die Meldungen können nur im Reiter ""Meldungen"" aktualisiert werden."))
            Exit Sub
        End If

        'MetaReports von Meldungart MK11 finden
        Dim riMetaReports = GetPossibleReports("P06Q2,~%AWS_K%")

        ' Creation runs when no meta-report list came back (Nothing) or when the list has entries.
        ' An empty list skips creation.
        If riMetaReports Is Nothing OrElse riMetaReports.Count <> 0 Then
            Using oProgress As New clProgressCallback(1)
                clReportingBBkAWS.CreateMissingReports(DataBlock, riMetaReports, oProgress)
            End Using
        End If
        DataExplorer.ReselectItem()
    End Sub

    <Obsolete("mnuReportingConfigReportsUpdateReports verwenden")>
    Public Overrides Sub mnuMeldungUpdateMeldungen(sender As Object)
        If mdGlobals.RightsManager.CheckRight("mnuReportingConfigReportsUpdateReports", "") Then
            mnuReportingConfigReportsUpdateReports(sender)
        End If
    End Sub

    Public Overrides Function GetLicenseKey() As mdLicense.enLicenseTask
        Return mdLicense.enLicenseTask.StartDalmeRiaReportingK34
    End Function

    ''' <summary>
    ''' The data must contain MD_LfdNummer and MD_Owner, otherwise the import stops before any
    ''' transaction starts. Each row also reads MD_MeldungID, which picks the report whose existing
    ''' MD rows are looked up.
    ''' </summary>
    Public Overrides Sub ImportTable(DataBlock As clDataBlock, oProgress As clProgressCallback, oData As DataTable, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImport.clImportRights), Optional rdML As clRowData = Nothing, Optional ByRef nDeleteCount As Integer? = Nothing)

        Try
            Dim lstRequiredColumns As String() = New String() {"MD_LfdNummer", "MD_Owner"}
            For Each sColumn In lstRequiredColumns
                If Not oData.Columns.Contains(sColumn) Then
                    ShowError(_TF("Die Datenquelle muss die Spalte {0} enthalten. Der Import wird abgebrochen.", sColumn))
                    Exit Sub
                End If
            Next
            ' Everything from here on, including deletions, runs in one transaction. The Finally
            ' block rolls it back unless the commit has already happened.
            DataBlock.ExecLayer.BeginTrans()
            'New DataBlock: generate a new DIS_ID and ID to keep them together
            Dim lstPresetColumns As String() = New String() {"MD_ID"}
            For Each sColumn In lstPresetColumns
                If Not oData.Columns.Contains(sColumn) Then
                    oData.Columns.Add(New DataColumn(sColumn, GetType(String)))
                End If
            Next

            'New DataBlock: generate a new DIS_ID and ID to keep them together
            Dim dsNewIDs As New Dictionary(Of String, Dictionary(Of String, String))

            Using oProgress2 = oProgress.SubProgress(oProgress.ProgressMax \ 4)
                oProgress2.ProgressMax = oData.Rows.Count
                For Each oRow As DataRow In oData.Rows
                    oProgress2.IncrementQuick()
                    ' A user cancel leaves the Sub with the transaction still open, so the Finally
                    ' block rolls it back.
                    If oProgress.UserTerminated Then Exit Sub

                    Dim disID = MakeText(oRow("MD_Owner"))
                    Dim mdMeldID = MakeText(oRow("MD_MeldungID"))
                    Dim newIDs As Dictionary(Of String, String) = Nothing
                    If Not dsNewIDs.TryGetValue(mdMeldID, newIDs) Then
                        newIDs = New Dictionary(Of String, String)
                        Dim qry As New clSQLQueryNew(enSqlFlags.None)
                        qry.From.Table = MD.Table
                        qry.From.AddTable(MD.Table, JOIN_TYPE.LEFT_JOIN)
                        qry.Fields.AddRange("Q4000", "Q4999", "Q4143")
                        qry.Sort.Add("Q4000")
                        qry.Where.AddSimplePart("Q46Q0", mdMeldID)
                        For Each row In qry.GetHierarchicalRowDataList(DataBlock)
                            Dim lfdNr = row.FieldData("Q4143", DataBlock).ValueString
                            newIDs(lfdNr) = row.Key
                        Next row
                        dsNewIDs(mdMeldID) = newIDs
                    End If
                    Dim lfdnummer = MakeText(oRow("MD_LfdNummer"))

                    Dim newID = ""
                    ' A running number that is already known keeps its key; an unknown one draws a
                    ' new counter value and is remembered. Two rows with running number 5 for a
                    ' report that has no MD rows yet get one new key, and the second row reuses
                    ' it.
                    If Not newIDs.TryGetValue(lfdnummer, newID) Then
                        newID = MD.Table.GetCounterValue(DataBlock)
                        newIDs(lfdnummer) = newID
                    End If
                    oRow("MD_ID") = newID
                Next oRow
            End Using

            ' When a report row is given, its MD rows whose key (Q4000) appears in no MD_ID of the
            ' import are deleted and counted in nDeleteCount.
            If rdML IsNot Nothing Then
                Dim qryKey = New clSQLQueryNew
                qryKey.Fields.AddRange(MD.Table.Fields)
                qryKey.Where.AddSimplePart("Q46Q0", rdML.Key)
                For Each rowKey As DataRow In DataBlock.GetDataEngine.GetDataTableFromQuery(qryKey.GetSQL).Rows
                    Dim rd = DataBlock.QueryRow(New clRowData(rowKey), False)
                    If oData.Select("MD_ID='" & rd.FieldData("Q4000").ValueString & "'").Length = 0 Then
                        rd.Delete(DataBlock)
                        nDeleteCount += 1
                    End If
                Next
            End If

            ' Maps each MD column that is present in the data to its field ID; columns without a
            ' matching field are not imported.
            Dim dsDstFields As New Dictionary(Of String, String)
            For Each oField In MD.Table.Fields
                If oData.Columns.Contains(oField.RealFieldName) Then
                    dsDstFields(oField.RealFieldName) = oField.FieldID
                End If
            Next

            ' The import gets a quarter of the parent progress range, and the commit follows only
            ' after it returns.
            clImport.ImportData(DataBlock, oRights, oData, dsDstFields, oProgress.SubProgress(oProgress.ProgressMax \ 4), "", False, New clImport.clImportConfiguration())
            oProgress.Done()
            DataBlock.ExecLayer.CommitTrans()

        Catch ex As Exception
            Throw
        Finally
            If DataBlock.ExecLayer.TransactionRunning Then
                DataBlock.ExecLayer.RollbackTrans()
            End If
        End Try
    End Sub

End Class
