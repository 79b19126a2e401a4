' Imports tabular data into the data block's tables, and bank statement transactions into the
' import booking table. ImportData hands the row loop to StartInThread. It turns each DataRow into
' a clImportRowContainer, which splits the mapped columns into one clRowData per target table,
' fills owners and keys and joins the rows. ImportDataOneRow then adds or updates those rows in a
' fixed table order, writing them directly or collecting them in a clRowObjectsBulk that is saved
' at the end. clImportRights both allows adds and updates per table and counts what was done. The
' MT940 entry points parse statements, map columns with AutoAssignColumns and pass them to
' ImportTransactions, which matches each transaction to an account, uses FindAnschluss to find
' where the stored balances continue, and saves the new transactions.
Imports eAgentur.Net.BankTools

Imports mimevel.common
Imports mimevel.common.Exceptions
Imports System.Text
Imports System.Threading

''' <summary>
''' Has only Shared members and the nested types they use, so every entry point receives its data
''' block, rights and column mapping as parameters instead of keeping import state on an instance.
''' </summary>
Public Class clImport
    ''' <summary>
    ''' When a column is mapped to this value, clImportRowContainer writes that column's value into
    ''' both field 10000 and field 20000 instead of into one field.
    ''' </summary>
    Public Const cstrIDKundeVertrag As String = "FFFFFF"
    ''' <summary>
    ''' Options read during an import: ImportData uses DisableChangeHandler and ImportCulture, and
    ''' SetFieldReal uses DecimalPoint, DateFormat and DataInDBEncoding. An empty ImportCulture,
    ''' DecimalPoint or DateFormat leaves the thread culture and the incoming values unchanged.
    ''' </summary>
    Public Class clImportConfiguration
        Public Property DisableChangeHandler As Boolean
        Public Property DataInDBEncoding As Boolean
        Public Property ImportCulture As String
        Public Property DateFormat As String
        Public Property DecimalPoint As String
        Public Property Quote As String
        Public Property Delimiter As String
        Public Property ImportProcedure As String
    End Class

    ''' <summary>
    ''' Wraps the single encoding flag into a fresh clImportConfiguration. Culture, date and decimal
    ''' settings stay empty, and because DisableChangeHandler stays False the change observer is
    ''' enabled during the import.
    ''' </summary>
    <Obsolete("use function with clImportConfiguration")>
    Public Shared Function ImportData(DataBlock As clDataBlock,
                                      oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights),
                                      oRS As DataTable,
                                      oCols As Dictionary(Of String, String),
                                      oProgress As clProgressCallback,
                                      strProduct As String,
                                      bContainsProductColumn As Boolean,
                                      Optional bDataInDataBaseEncoding As Boolean = False) As Boolean
        Return ImportData(DataBlock, oRights, oRS, oCols, oProgress, strProduct, bContainsProductColumn, New clImportConfiguration() With {
            .DataInDBEncoding = bDataInDataBaseEncoding
        })
    End Function

    ''' <summary>
    ''' Returns True only when every row was processed and the optional bulk save finished. A cancel
    ''' by the user, an invalid ImportCulture or any exception yields False. The call does not
    ''' return until the delegate has reported a result.
    ''' </summary>
    Public Shared Function ImportData(DataBlock As clDataBlock,
                                        oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights),
                                        oRS As DataTable,
                                        oCols As Dictionary(Of String, String),
                                        oProgress As clProgressCallback,
                                        strProduct As String,
                                        bContainsProductColumn As Boolean,
                                        oImportConfig As clImportConfiguration) As Boolean

        ' A missing configuration is replaced by defaults so the delegate can read its properties
        ' without null checks.
        If oImportConfig Is Nothing Then
            oImportConfig = New clImportConfiguration
        End If
        '10.04.2024 Imports dürfen nicht im main thread stattfinden
        '           -> hat geklemmt bei Vertragstypen Import
        Dim bSuccess As System.Nullable(Of Boolean) = Nothing
        ' bSuccess stays Nothing while the delegate runs and is the completion signal for the wait
        ' loop below. oDataRow lives outside the delegate so the error handler can report the row
        ' that was being imported when an exception occurred.
        Dim oDataRow As DataRow = Nothing
        StartInThread(New ThreadStart(Sub()
                                          ' The thread's culture is saved first and restored in
                                          ' Finally, so parsing under ImportCulture does not leak
                                          ' into later work on the same thread.
                                          Dim oCulture = System.Threading.Thread.CurrentThread.CurrentCulture

                                          If IsNotEmpty(oImportConfig.ImportCulture) Then
                                              Try
                                                  System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(oImportConfig.ImportCulture)
                                              Catch ex As Exception
                                                  ' An unknown culture name ends the import before any
                                                  ' row is touched. Neither the culture nor the change
                                                  ' observer has been changed at this point, so there
                                                  ' is nothing to restore.
                                                  bSuccess = False
                                                  Exit Sub
                                              End Try

                                          End If

                                          ' The previous observer flag is captured before it is
                                          ' overwritten, and the Finally puts it back. With
                                          ' DisableChangeHandler True the observer is off for the
                                          ' whole import.
                                          Dim bCO As Boolean = DataBlock.GetDataEngine.EnableChangeObserver
                                          DataBlock.GetDataEngine.EnableChangeObserver = Not oImportConfig.DisableChangeHandler
                                          Try
                                              ' Without a caller-supplied progress object one is
                                              ' created here, so Increment and UserTerminated can
                                              ' be called without checks in the loop.
                                              If oProgress Is Nothing Then
                                                  oProgress = New clProgressCallback(1)
                                              End If
                                              ' A ProgressMax of 1 is treated as not yet set and
                                              ' is replaced by the row count; for example, 250
                                              ' source rows give a range of 250. Any other preset
                                              ' maximum is kept.
                                              If oProgress.ProgressMax = 1 Then
                                                  oProgress.ProgressMax = oRS.Rows.Count
                                              End If
                                              Dim oBulkSave As clRowObjectsBulk = Nothing
                                              ' With the IMPORT_USE_BULK_ADD debug flag set, rows
                                              ' are only collected in oBulkSave and written by one
                                              ' Save after the loop. Otherwise oBulkSave is
                                              ' Nothing and ImportDataOneRowHelper writes each row
                                              ' through clDataEngine at once.
                                              If IsDebugFlagTrue("IMPORT_USE_BULK_ADD", DebugMode(True)) Then
                                                  oBulkSave = New clRowObjectsBulk
                                              End If
                                              ' Raised to 100 for the duration of the loop and
                                              ' reset to 0 in Finally, so the setting never
                                              ' outlives this import.
                                              DataBlock.CounterValueCacheFillCount = 100
                                              '30.03.2022:  Dieser Import wird per routine DataBlock("tbl") verwendet (clExcelFiles.frmEasyImport)
                                              '           -> diese ist teilweise nicht im UI Thread
                                              '20.07.2022: Umbau Imports unter UpdateList/AddList
                                              '24.01.2022/24.07.2022: Umbau auch auf Vormerkung und neues Bulk
                                              For Each oDataRow In oRS.Rows
                                                  ' Progress is advanced before the row is imported;
                                                  ' the error message in the Catch uses
                                                  ' oProgress.Progress to name the failing record.
                                                  oProgress.Increment()
                                                  ImportDataOneRow(oBulkSave, DataBlock, oRights, oCols, strProduct, bContainsProductColumn, oDataRow, oImportConfig)
                                                  ' Cancellation is checked after each row, so the row
                                                  ' in progress is finished first. Rows collected in
                                                  ' oBulkSave up to then are not saved, because the
                                                  ' Save after the loop is skipped.
                                                  If oProgress.UserTerminated Then
                                                      bSuccess = False
                                                      Exit Sub
                                                  End If
                                              Next
                                              If oBulkSave IsNot Nothing Then
                                                  ' The bulk is saved once for all rows, with the same
                                                  ' user text (user ID plus ';import') that the direct
                                                  ' path passes to AddNewData and UpdateData.
                                                  oBulkSave.Save(DataBlock, mdGlobals.User.UserID & ";import", , True)
                                              End If

                                              bSuccess = True
                                          Catch e As Exception
                                              ' Builds a listing of at most the first 16 columns
                                              ' of the current row as 'name = value' lines. Values
                                              ' longer than 50 characters are cut to 48 plus
                                              ' '...', so a 60-character value shows 48 characters
                                              ' and the ellipsis.
                                              Dim _strDetails As String = ""
                                              If oDataRow IsNot Nothing AndAlso oDataRow.Table IsNot Nothing AndAlso oDataRow.Table.Columns.Count > 0 Then
                                                  For i = 0 To Math.Min(15, oDataRow.Table.Columns.Count - 1)

                                                      _strDetails = _strDetails & vbCrLf & oDataRow.Table.Columns(i).ColumnName & " = "
                                                      ' A Nothing cell is shown as 'Leer'. DBNull is not
                                                      ' Nothing, so it appears as '' through its empty
                                                      ' string form.
                                                      If oDataRow(i) Is Nothing Then
                                                          _strDetails = _strDetails & "Leer"
                                                      Else
                                                          _strDetails = _strDetails & "'" & If(oDataRow(i).ToString.Length > 50, oDataRow(i).ToString.Left(48) & "...", oDataRow(i).ToString) & "'"
                                                      End If
                                                  Next
                                              End If
                                              ' The error is shown from inside the delegate and
                                              ' the import is reported as failed. Rows that the
                                              ' direct path saved before the failure stay saved.
                                              ShowError(e, _TF("Import-Fehler bei Datensatz #{0}" & vbCrLf & "{1}", oProgress.Progress, _strDetails))
                                              bSuccess = False
                                          Finally
                                              ' Runs on success, cancel and exception alike, and
                                              ' restores the three settings changed at the start.
                                              DataBlock.CounterValueCacheFillCount = 0
                                              System.Threading.Thread.CurrentThread.CurrentCulture = oCulture
                                              DataBlock.GetDataEngine.EnableChangeObserver = bCO
                                          End Try
                                      End Sub))

        ' Polls every 100 ms while pumping the message loop with Application.DoEvents, so the UI
        ' stays responsive until the delegate assigns bSuccess. The culture failure, cancel,
        ' success and caught-exception paths each assign it.
        While bSuccess Is Nothing
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        End While

        ' The Nullable is converted to Boolean; it holds a value once the loop has exited.
        Return bSuccess
    End Function

    ''' <summary>
    ''' Passes no bulk object and False, which resolves to the Boolean overload below, so rows are
    ''' written directly with default import settings.
    ''' </summary>
    <Obsolete("Use ImportDataOneRow with Nothing as first parameter instead")>
    Public Shared Sub ImportDataOneRow(
     DataBlock As clDataBlock,
     oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights),
     oCols As Dictionary(Of String, String),
     strProduct As String,
     bContainsProductColumn As Boolean,
     oRow As DataRow)
        ImportDataOneRow(Nothing, DataBlock, oRights, oCols, strProduct, bContainsProductColumn, oRow, False)
    End Sub
    <Obsolete("Use ImportDataOneRow with importconfig as first parameter instead")>
    Public Shared Sub ImportDataOneRow(oBulkSave As clRowObjectsBulk,
                                        DataBlock As clDataBlock,
                                        oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights),
                                        oCols As Dictionary(Of String, String),
                                        strProduct As String,
                                        bContainsProductColumn As Boolean,
                                        oRow As DataRow,
                                        Optional bDataInDataBaseEncoding As Boolean = False)

        ' Same wrapping as the obsolete ImportData: only the encoding flag is carried over into a
        ' new configuration.
        ImportDataOneRow(oBulkSave, DataBlock, oRights, oCols, strProduct, bContainsProductColumn, oRow, New clImportConfiguration() With {
            .DataInDBEncoding = bDataInDataBaseEncoding
        })
    End Sub



    ''' <summary>
    ''' Splits one source row into per-table clRowData entries through clImportRowContainer, then
    ''' imports them in table order. With oBulkSave Nothing, every add or update is written
    ''' immediately.
    ''' </summary>
    Public Shared Sub ImportDataOneRow(oBulkSave As clRowObjectsBulk,
                                        DataBlock As clDataBlock,
                                        oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights),
                                        oCols As Dictionary(Of String, String),
                                        strProduct As String,
                                        bContainsProductColumn As Boolean,
                                        oRow As DataRow,
                                        oImportConfig As clImportConfiguration)


        Dim oDataRowContainer As New clImportRowContainer(DataBlock, oRights, oCols, strProduct, bContainsProductColumn, oRow, oImportConfig)

        ImportDataOneRow(oBulkSave, DataBlock, oRights, oDataRowContainer)

    End Sub

    ''' <summary>
    ''' Imports the rows of one container in a fixed order: first every table listed in strTableIDs,
    ''' in list order, then every remaining table. Tables earlier in the list are therefore always
    ''' added or updated before later ones and before unlisted tables.
    ''' </summary>
    Public Shared Sub ImportDataOneRow(oBulkSave As clRowObjectsBulk, DataBlock As clDataBlock, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights), oRows As clImportRowContainer)
        'changed 18.07.2022: saubere Import in bestimmter Reihenfolge start
        Const strTableIDs As String = "01, 02, 04, 07, 06, 05, 08, 24, 21, 2B, 46, 59, 33, 54, 23, B1, B9, B0, H0, 45, 44, 2A, 18, 35, 58, 50, 12, 9G, 9H, 13, 10, 22, 26, 29, 6P, 6B, 6C, 6D, B2, 61, B4, B5, 2D, 80, 20, 74, 72, 15, 14, 25, 2E, 2C, 79, 73, 98, 9I, 2G, 2F, 30, 31, 36, 37, 38, 64, 6W, 66, 67, 19, 6G, 65, 68, 76, 70, 7K, 7S, 7R, 7Q, 7L, 60, 6M, 69, 62, 6A, 6E, 6F, 6H, G1, G0, 6U, 6V, 6L, 8C, G2, 6Q, 6I, 6N, 6S, 6T, 8B, 8A, 8E, 8F, 8G, 32, 34, 57, 56, 55, 27, 28, 5A, 52, 53, 51, 5B, 5C, 5D, 75, 71, B3, 7B, 7A, 7C, 7D, 7E, 7F, 7G, 7H, 7I, 81, 82, 97, 90, 63, 91, 93, 96, 99, 9A, 9D, 9E, 9R, 9S, 9U, A0, A1, A2, 77, 78, 6K, C0, C1, D0, D1, D2, D3, D4, D5, D6, D7, D8, D9, E0, E1, E2, E3, E4, E5, E6, E7, E8, E9, 39, Q2, P0, P5, P7, P1, P2, P3, P4, P6, Q3, Q0, Q1, Q4, Q5, Q6, C6, C7, C8, 9B, 6J, 7J, 7N, 7M, 7P, 7T, 7U, C4, C5, H2, 11, 2H, 2I"
        ' Entries are separated by ', ', so each piece keeps a leading space that the loop trims.
        ' A listed ID that is missing from TableMap is skipped.
        Dim aryTableIDs = strTableIDs.Split(","c, StringSplitOptions.RemoveEmptyEntries)

        For Each strTableID As String In aryTableIDs
            strTableID = strTableID.Trim
            If DataBlock.TableMap.ContainsKey(strTableID) Then
                Dim oTe As mdFieldmap.TableMap.Entry = DataBlock.TableMap.Item(strTableID.Trim)
                If oRows.ContainsKey(oTe) Then
                    ImportDataOneRowHelper(oBulkSave, DataBlock, oRows.Item(oTe), oRights)
                End If
            End If
        Next
        'alle Übriggebliebennen eintragen

        For Each oDataRow In oRows.Values
            ' The check runs against the raw list text, so a table counts as listed whenever its
            ' TableID appears anywhere in that string. Tables handled in the first pass are
            ' therefore not imported twice.
            If Not strTableIDs.Contains(oDataRow.Table.TableID) Then
                ImportDataOneRowHelper(oBulkSave, DataBlock, oDataRow, oRights)
            End If
        Next

        'changed 18.07.2022: saubere Import in bestimmter Reihenfolge end
    End Sub

    'refactored 18.07.2022
    Private Shared Sub ImportDataOneRowHelper(oBulkSave As clRowObjectsBulk, DataBlock As clDataBlock, oDataRow As clRowData, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights))
        '24.01.2022 start

        '10.12.2018: umgebaut auf clRowObject
        If Not String.IsNullOrEmpty(Trim(oDataRow.Key)) AndAlso oRights.ContainsKey(oDataRow.Table) Then
            ' Decides per table row whether to add, update or skip it. Rows with a blank key, or
            ' without an entry in oRights, are ignored. All others are cleaned with
            ' ClearWhitespaceAndNull before they are compared with stored or pending data.
            oDataRow.ClearWhitespaceAndNull()


            Dim oFoundRow As clRowData = Nothing
            ' In bulk mode the row may already be pending from an earlier source row with the same
            ' Identifier. The pending adds are searched first, then the pending updates.
            If oBulkSave IsNot Nothing Then
                oFoundRow = oBulkSave.AddNewList.Where(Function(x) x.Item1.Identifier = oDataRow.Identifier).Select(Function(x) x.Item1).FirstOrDefault
                If oFoundRow Is Nothing Then
                    oFoundRow = oBulkSave.UpdateList.Where(Function(x) x.Item1.Identifier = oDataRow.Identifier).Select(Function(x) x.Item1).FirstOrDefault
                End If

                ' A pending add with the same Identifier absorbs the new values: only the
                ' differing fields are copied into it and the method returns. Two source rows for
                ' the same record therefore yield one insert, and the add counter is not raised
                ' again.
                If oFoundRow IsNot Nothing AndAlso oFoundRow.Status = clRowData.enRowStatus.enPreparedForAdding Then

                    oDataRow.ClearWhitespaceAndNull()
                    Dim oDiff = oFoundRow.Diff(oDataRow, False, False)
                    For Each oFD In oDiff.ToFieldDataList()
                        oFoundRow.SetFieldData(oFD)
                    Next
                    Exit Sub
                End If
            End If

            ' The code treats a row returned by GetRow with status enPreparedForAdding as a record
            ' that is not stored yet; any other status leads to the update path.
            Dim oExistingRow As clRowData = DataBlock.GetRow(oDataRow.Identifier)

            If oExistingRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                'neuer Datensatz

                If oRights(oDataRow.Table).AllowAdd Then
                    '20220221: wenn oexitingrow nicthing bleibt, dann new aus DB
                    If oBulkSave Is Nothing Then
                        ' Direct path: the row is inserted at once with the import user text.
                        clDataEngine.AddNewData(DataBlock, oDataRow, mdGlobals.User.UserID & ";import")
                    Else
                        'korrektur: eine vormerkung kann nicht ueberschrieben werden
                        'darum read only:
                        oDataRow.Status = clRowData.enRowStatus.enPreparedForAdding
                        ' Setting the status lets a later source row with the same Identifier find
                        ' this entry in AddNewList and merge into it instead of being added a
                        ' second time.
                        oDataRow.SaveBulk(oBulkSave)
                    End If
                    ' Counted whenever the add is allowed, in both direct and bulk mode. Rows
                    ' rejected by AllowAdd are dropped without being counted.
                    oRights.Item(oDataRow.Table).CountAdd += 1
                End If
            Else
                ' Only the differing fields form oDiff. An empty diff means the stored record
                ' already matches, so nothing is written or counted.
                Dim oDiff = oExistingRow.Diff(oDataRow, False, False)
                If Not oDiff.Empty Then
                    'update, neue Daten da
                    If oRights(oDataRow.Table).AllowUpdate Then
                        oDiff.Changed = True
                        ' In bulk mode the whole imported row is queued, not the diff.
                        If oBulkSave Is Nothing Then

                            clDataEngine.UpdateData(DataBlock, oDiff, mdGlobals.User.UserID & ";import")
                        Else
                            'vorher Bug! hat oDiff beim bulkSave geschickt obwohl oFundRow gesucht wurde
                            oDataRow.SaveBulk(oBulkSave)
                        End If
                        oRights.Item(oDataRow.Table).CountUpdate += 1
                    End If

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Parses the data with clMT940Reader and lets ImportTransactions find the accounts itself,
    ''' because arrKto is Nothing. Duplicate hashes are skipped silently and the IB table allows
    ''' adds only. The result is that entry's CountAdd, or 0 when nothing could be parsed.
    ''' </summary>
    Public Shared Function ImportMT940Data(Datablock As clDataBlock, data As Object) As Integer
        Dim tblStatements As DataTable = clMT940Reader.Parse(data)
        If tblStatements Is Nothing OrElse tblStatements.Rows.Count = 0 Then Return 0

        Dim oProgress As New clProgressCallback(1)
        oProgress.ProgressMax = tblStatements.Rows.Count
        oProgress.Start()

        Dim oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights) = New Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights)
        oRights.Add(xtbl.IB.Table, New clImportRights(True, False))

        ImportTransactions(Datablock, oRights, tblStatements, AutoAssignColumns(Datablock, tblStatements), oProgress, True, Nothing, Settings.DBProps.ImportSTAWithConsistencyCheck.Value)

        Return oRights(xtbl.IB.Table).CountAdd
    End Function

    ''' <summary>
    ''' Same as above, but with a single account built from nKonto and strOwner, so continuation
    ''' search and account matching use only that account.
    ''' </summary>
    Public Shared Function ImportMT940Data(Datablock As clDataBlock, data As Object, nKonto As Integer, strOwner As String) As Integer
        Dim tblStatements As DataTable = clMT940Reader.Parse(data)
        If tblStatements Is Nothing OrElse tblStatements.Rows.Count = 0 Then Return 0

        Dim oProgress As New clProgressCallback(1)
        oProgress.ProgressMax = tblStatements.Rows.Count
        oProgress.Start()

        Dim oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights) = New Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights)
        oRights.Add(xtbl.IB.Table, New clImportRights(True, False))

        ImportTransactions(Datablock, oRights, tblStatements, AutoAssignColumns(Datablock, tblStatements), oProgress, True, New clFondsTransactionType() {New clFondsTransactionType(Datablock, nKonto, strOwner)},
                           Settings.DBProps.ImportSTAWithConsistencyCheck.Value)

        Return oRights(xtbl.IB.Table).CountAdd
    End Function
    ''' <summary>
    ''' Variant for a caller-supplied set of accounts; passing Nothing behaves like the first
    ''' overload.
    ''' </summary>
    Public Shared Function ImportMT940Data(Datablock As clDataBlock, data As Object, arrTransactionTypes As clFondsTransactionType()) As Integer
        Dim tblStatements As DataTable = clMT940Reader.Parse(data)
        If tblStatements Is Nothing OrElse tblStatements.Rows.Count = 0 Then Return 0

        Dim oProgress As New clProgressCallback(1)
        oProgress.ProgressMax = tblStatements.Rows.Count
        oProgress.Start()

        Dim oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights) = New Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights)
        oRights.Add(xtbl.IB.Table, New clImportRights(True, False))

        ImportTransactions(Datablock, oRights, tblStatements, AutoAssignColumns(Datablock, tblStatements), oProgress, True, arrTransactionTypes, Settings.DBProps.ImportSTAWithConsistencyCheck.Value)

        Return oRights(xtbl.IB.Table).CountAdd
    End Function

    ''' <summary>
    ''' State for one account during one ImportTransactions run: the account, one continuation entry
    ''' per currency, the last collective transaction (Sammler), how many transactions were saved,
    ''' and whether any row was newer than the continuation date.
    ''' </summary>
    Private Class clAnschluss
        Public Konto As clFondsTransactionType = Nothing
        Public NeueBuchungenVorhanden As Boolean = False
        Friend SavedCnt As Integer

        ''' <summary>
        ''' Keyed by currency code. AddAnschlussCurrency keeps the first entry per currency and
        ''' ignores later ones, so a continuation loaded from the database is never replaced by a
        ''' default created during the import.
        ''' </summary>
        Private Currencies As Dictionary(Of String, clAnschlussCurrency) = New Dictionary(Of String, clAnschlussCurrency)
        Public Property Sammler As clAccountTransaction
        Public Sub AddAnschlussCurrency(oCurrency As clAnschlussCurrency)
            If Not Currencies.ContainsKey(oCurrency.Currency) Then Currencies.Add(oCurrency.Currency, oCurrency)
        End Sub

        Public Function GetAnschlussCurrency(strCurrency As String) As clAnschlussCurrency
            If Currencies.ContainsKey(strCurrency) Then
                Return Currencies(strCurrency)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Produces 'date / balance | currency' for each currency, with the balance in N2 format,
        ''' joined by ', '. For example, a balance of 1234.5 in EUR ends in '1,234.50 | EUR' under
        ''' an English culture. With no currency it returns the fixed text 'Kein Anschluss
        ''' vorhanden.'.
        ''' </summary>
        Public Function GetAnschlussCurrencyInfo() As String
            Dim oSb As New StringBuilder
            If Currencies.Count > 0 Then
                Dim bFirst As Boolean = True
                For Each oC In Currencies.Values
                    If Not bFirst Then
                        oSb.Append(", ")
                    End If
                    oSb.AppendFormat("{0:d} / {1:N2} | {2}", oC.StartDate, oC.StartSaldo, oC.Currency)
                    bFirst = False
                Next
            Else
                oSb.Append("Kein Anschluss vorhanden.")
            End If
            Return oSb.ToString
        End Function

        Public ReadOnly Property AutomatischerAnschluss As Boolean
            Get
                Dim bAutomatischerAnschluss As Boolean = True

                ' With no currency registered the property reports False.
                If Currencies.Count = 0 Then
                    'wenn keine Anschluss gesetzt ist, dann suchen
                    'Wenn eine Währung keinen AA hat, dann gilt: Anschluss finden für alle. Es ist immer nur ein AA zulässig
                    bAutomatischerAnschluss = False
                    Exit Property
                Else
                    For Each oC In Currencies.Values
                        bAutomatischerAnschluss = bAutomatischerAnschluss Or oC.AutomatischerAnschluss
                    Next
                End If
                Return bAutomatischerAnschluss
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One continuation point for a currency: the balance and booking date that the next imported
    ''' transaction must continue from. AutomatischerAnschluss True means the point still has to be
    ''' found in the incoming rows; False means it is resolved or was derived from the data.
    ''' </summary>
    Private Class clAnschlussCurrency
        Public Currency As String
        Public StartSaldo As Decimal = 0D
        Public StartDate As Date = #1/1/2000#
        Public AutomatischerAnschluss As Boolean
    End Class

    ''' <summary>
    ''' Reads the two most recent stored root transactions per currency for the account: same
    ''' booking account and fund ID, non-empty hash, no parent. Each currency's end balance and
    ''' booking date become its continuation point, with AutomatischerAnschluss True. With fewer
    ''' than two rows in total no currency is registered, and a trace notes the failed search.
    ''' </summary>
    Private Shared Function FindAnschluss(Datablock As clDataBlock, oKonto As clFondsTransactionType) As clAnschluss


        ' ROW_NUMBER restarts per currency and ranks by transaction number, then booking date,
        ' then ID, all descending. rn < 3 keeps the top two rows of each currency, and the outer
        ' ORDER BY lists them currency by currency with rn 1 before rn 2.
        Dim strSQL As String = <sql><![CDATA[
SELECT  t.IB_EndSaldo, t.IB_BuchungsDatum, t.IB_Currency
FROM 
(
SELECT Fonds_IB_ImportBuchungen.IB_EndSaldo, Fonds_IB_ImportBuchungen.IB_BuchungsDatum, IB_Currency, IB_ID,
ROW_NUMBER() OVER(PARTITION BY Fonds_IB_ImportBuchungen.IB_Currency ORDER BY Fonds_IB_ImportBuchungen.IB_Transaction DESC , Fonds_IB_ImportBuchungen.IB_BuchungsDatum DESC , Fonds_IB_ImportBuchungen.IB_ID DESC) AS rn 
FROM Fonds_IB_ImportBuchungen
WHERE 
( Fonds_IB_ImportBuchungen.IB_BuchungsKonto = {0} 
	 AND Fonds_IB_ImportBuchungen.IB_FondsID = N'{1}' 
	 AND Fonds_IB_ImportBuchungen.IB_Hash > N'' 
	 AND ((Fonds_IB_ImportBuchungen.IB_ParentID IS NULL) OR (Fonds_IB_ImportBuchungen.IB_ParentID = N'' )) 
	 )
 
)t 
WHERE rn <3
ORDER BY t.IB_Currency, t.rn, t.IB_BuchungsDatum DESC, t.IB_ID DESC
]]></sql>.Value
        'an dieser Stelle updaten, ob Anschluss in Ordnung ist
        strSQL = String.Format(strSQL, MakeInt(oKonto.Key), mdTypes.MakeText(oKonto.Owner).Replace("'", "''"))

        Dim oAnschluss As New clAnschluss
        ' The query text carries the account key as an integer and the owner with its single
        ' quotes doubled, so an owner containing an apostrophe stays inside the N'...' literal.
        Dim oDat As DataTable = Datablock.GetDataEngine.GetDataTableFromQuery(strSQL, True)

        If oDat.Rows.Count >= 2 Then
            ' Stepping by two reads every second row of the result, starting with the first.
            For i = 0 To oDat.Rows.Count - 1 Step 2
                If MakeDecimal(oDat.Rows(0)(0)) <> 0 OrElse MakeDecimal(oDat.Rows(1)(0)) <> 0 Then
                    Dim strCurrency As String = mdTypes.MakeText(oDat.Rows(i)(2))
                    Dim dblSaldo As Decimal = MakeDecimal(oDat.Rows(i)(0))
                    Dim dtBuchungsDatum As Date = MakeDate(oDat.Rows(i)(1))
                    oAnschluss.AddAnschlussCurrency(New clAnschlussCurrency With {
                            .Currency = strCurrency,
                            .StartSaldo = dblSaldo,
                            .StartDate = dtBuchungsDatum,
                            .AutomatischerAnschluss = True
                            })
                    mdTracer.Trace("ImportTransactions", String.Format("MT940, Anschlusssuche ab {1:d}, {0:N2}, Währung ({2}, {3}/{4}", dblSaldo, dtBuchungsDatum, strCurrency, oKonto.Key, oKonto.Owner))
                End If
            Next
        Else
            mdTracer.Trace("ImportTransactions", String.Format("MT940, Anschlusssuche erfolglos {0}/{1}", oKonto.Key, oKonto.Owner))
        End If


        ' The account is attached in every case, so transactions can be matched to it even when no
        ' continuation was found.
        oAnschluss.Konto = oKonto

        Return oAnschluss
    End Function

    ''' <summary>
    ''' Builds one transaction from a statement row. The HASH column is copied directly, and every
    ''' other mapped column is routed by the last two characters of its target field ID. The loop
    ''' never reads column 0, and values rejected by IsBad are ignored.
    ''' </summary>
    Private Shared Function ConvertToTransaction(Datablock As clDataBlock, oRow As DataRow, oCols As Dictionary(Of String, String)) As clAccountTransaction
        Dim oNewTransaction As New clAccountTransaction(Datablock)
        ' Indexes 1 to 16 hold the purpose lines from targets 01 to 09 and 0A to 0G; index 0 stays
        ' unused.
        Dim arrPurpose(16) As String

        oNewTransaction.Hash = mdTypes.MakeText(oRow("HASH"))
        For nColumnIdx As Integer = 1 To oRow.Table.Columns.Count - 1
            Dim oVal As Object = oRow(nColumnIdx)
            If oCols.ContainsKey(oRow.Table.Columns(nColumnIdx).ColumnName) Then
                ' The mapped field ID is prefixed with '0' and its last two characters are taken.
                ' For example, a mapping '68830' selects '30', and a mapping '5' becomes '05'.
                Dim strTargetField As String = Right("0" & mdTypes.MakeText(oCols(oRow.Table.Columns(nColumnIdx).ColumnName)), 2)

                If Not IsBad(oVal) Then
                    Try
                        Select Case strTargetField
                            Case "30" 'Saldo
                                oNewTransaction.Amount = MakeDecimal(oVal)
                            Case "31" 'EndSaldo
                                ' Target 31 only fills Amount, negated, when no earlier column has
                                ' set it; for example, 12.50 becomes -12.50. Columns are processed
                                ' left to right, so a later target 30 column still overwrites it.
                                If oNewTransaction.Amount = 0 Then
                                    oNewTransaction.Amount = -1 * MakeDecimal(oVal)
                                End If
                            Case "22"
                                oNewTransaction.ClientName = mdTypes.MakeText(oVal)
                            Case "23"
                                oNewTransaction.ClientNameExtension = mdTypes.MakeText(oVal)
                            Case "35"
                                oNewTransaction.Executiondate = MakeDate(oVal)
                            Case "38"
                                oNewTransaction.Saldo = MakeDecimal(oVal)
                            Case "40"
                                oNewTransaction.EndSaldo = MakeDecimal(oVal)
                            Case "39"
                                oNewTransaction.Currency = mdTypes.MakeText(oVal)
                            Case "36"
                                oNewTransaction.Valutadate = MakeDate(oVal)
                            Case "37"
                                oNewTransaction.TextCode = MakeInt(oVal)
                            Case "34"
                                oNewTransaction.TextCode2 = mdTypes.MakeText(oVal) 'neue Felder
                            Case "01"
                                arrPurpose(1) = mdTypes.MakeText(oVal)
                            Case "02"
                                arrPurpose(2) = mdTypes.MakeText(oVal)
                            Case "03"
                                arrPurpose(3) = mdTypes.MakeText(oVal)
                            Case "04"
                                arrPurpose(4) = mdTypes.MakeText(oVal)
                            Case "05"
                                arrPurpose(5) = mdTypes.MakeText(oVal)
                            Case "06"
                                arrPurpose(6) = mdTypes.MakeText(oVal)
                            Case "07"
                                arrPurpose(7) = mdTypes.MakeText(oVal)
                            Case "08"
                                arrPurpose(8) = mdTypes.MakeText(oVal)
                            Case "09"
                                arrPurpose(9) = mdTypes.MakeText(oVal)
                            Case "0A"
                                arrPurpose(10) = mdTypes.MakeText(oVal)
                            Case "0B"
                                arrPurpose(11) = mdTypes.MakeText(oVal)
                            Case "0C"
                                arrPurpose(12) = mdTypes.MakeText(oVal)
                            Case "0D"
                                arrPurpose(13) = mdTypes.MakeText(oVal)
                            Case "0E"
                                arrPurpose(14) = mdTypes.MakeText(oVal)
                            Case "0F"
                                arrPurpose(15) = mdTypes.MakeText(oVal)

                            Case "0G"
                                arrPurpose(16) = mdTypes.MakeText(oVal)

                            Case "10"
                                oNewTransaction.BankCode = mdTypes.MakeText(oVal)
                            Case "11"
                                oNewTransaction.AccountNumber = mdTypes.MakeText(oVal)

                            Case "41"
                                oNewTransaction.EndToEndID = mdTypes.MakeText(oVal)
                            ' Target 42 is recognised, but its value is discarded.
                            Case "42"

                            Case "43"
                                oNewTransaction.ParentID = mdTypes.MakeText(oVal)
                            Case "44"
                                oNewTransaction.IsBulkTrans = mdTypes.MakeBool(oVal)
                            Case "51"
                                oNewTransaction.ProductAccountNumber = mdTypes.MakeText(oVal).Replace(" ", "")
                            Case "50"
                                oNewTransaction.ProductBankCode = mdTypes.MakeText(oVal).Replace(" ", "")

                        End Select
                    Catch ex As Exception
                        ' A conversion error on one value drops only that field; the remaining
                        ' columns are still read.
                        SilentlyIgnoreException(ex)
                    End Try
                End If
            End If
        Next
        ' All 16 slots are handed to AddPurposeLine in order, including slots that no column
        ' filled.
        For k = 1 To 16
            oNewTransaction.AddPurposeLine(arrPurpose(k))
        Next
        Return oNewTransaction
    End Function

    ''' <summary>
    ''' Imports parsed statement rows as account transactions. Each row is matched to an account in
    ''' arrAutomaticAnschluss, filtered by the per-currency continuation point when
    ''' bAutomatischerAnschluss is set, checked for an existing hash, and saved directly or through
    ''' oCheckObject. Returns False on cancel, when the user answers 1000 or 3000 in a confirm
    ''' dialog, or on any exception; otherwise True.
    ''' </summary>
    Public Shared Function ImportTransactions(Datablock As clDataBlock,
                                              oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights),
                                              oRS As DataTable,
                                              oCols As Dictionary(Of String, String),
                                              oProgress As clProgressCallback,
                                              bIgnoreDuplicateLines As Boolean,
                                              arrKto As clFondsTransactionType(),
                                              bAutomatischerAnschluss As Boolean) As Boolean

        ' Statement account numbers that match no known account. They are collected without
        ' duplicates and reported once at the end.
        Dim lstDeferredAccounts As New List(Of String)

        ' Half the row count, by integer division, is the number of duplicate-hash rows after
        ' which the first confirm dialog appears; for example, 7 rows give 3.
        Dim _totalResult As Integer = oRS.Rows.Count \ 2 'initial quote
        Dim _skipMsgShown As Boolean = False
        Dim _skipAll As Boolean = False
        Dim _receivedSkipCount As Integer = 0


        'letzten DS holen, Felder daraus zuweisen
        Dim arrAutomaticAnschluss As New List(Of clAnschluss)
        ' Without explicit accounts, every BT row in which at least one of the listed fields is
        ' not Nothing (parts combined with OR) becomes a candidate account. The first two parts
        ' are only added when their field exists in FieldMap.
        If arrKto Is Nothing Then
            Dim oSql As New clSQLQueryNew(enSqlFlags.None)
            oSql.From.Table = eAgentur.xtbl.BT.Table
            oSql.Where.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
            If FieldMap.ContainsKey("61009") Then
                oSql.Where.AddSimplePart("61009", Nothing, enClause_Operator.Clause_NotEqual)
            End If
            If FieldMap.ContainsKey("61802") Then
                oSql.Where.AddSimplePart("61802", Nothing, enClause_Operator.Clause_NotEqual)
            End If
            oSql.Where.AddSimplePart("613B2", Nothing, enClause_Operator.Clause_NotEqual)

            'letztes anschluss kontrollieren
            For Each oDR As DataRow In Datablock.GetDataEngine.GetDataTableFromQuery(oSql, True).Rows
                arrAutomaticAnschluss.Add(FindAnschluss(Datablock, New clFondsTransactionType(Datablock, New clRowData(oDR))))
            Next
        Else
            For Each oKonto In arrKto
                arrAutomaticAnschluss.Add(FindAnschluss(Datablock, oKonto))
            Next
        End If

        'alles durchlaufen
        Dim nTransactionNo As Integer = MakeInt(Datablock.GetDom("68813", enDOMFunction.DOMMax)) + 1
        ' nTransactionNo is the current maximum of field 68813 plus one, so 41 gives 42, and every
        ' transaction saved in this run gets that same number. bDebug only adds trace output.
        Dim bDebug = IsDebugFlagTrue("Debug_ImportTransactions", False)
        Dim lstimportTransactions As New List(Of clAccountTransaction)
        Try
            '20210916: Checkobject ist eine Funktion im Hauptsystem um unbehnadelte daten in ein separates SQL zu schicken (Phase 1)
            Dim oCheckObject As clRowObjectsBulk = If(IsDebugFlagTrue("Disable_125398_CheckImportTransactionsEndSaldoToAccountStartSaldo", False),
                                                      Nothing,
                                                      New clRowObjectsBulk)
            ' Unless the debug flag disables it, oCheckObject collects the first saved
            ' transactions instead of writing them, until the balance check below writes them.
            ' After that, transactions are saved one by one.
            For Each oDataRow As DataRow In oRS.Rows
                oProgress.Increment()

                ' An empty mapping only produces a warning for each row; ConvertToTransaction then
                ' fills only the hash.
                If oCols.Count = 0 Then
                    'kontrolle ob fehler in empddata (vermtl. muss transfernummer in Ìid gesucht werden)
                    mdTracer.TraceWarn("ImportTransactions oCols.Count=0 -> keine Spalten zugeordnet. ConvertToTransactions wird deshalb vermutlich keine Daten liefern")
                End If
                '19.01.2022: feld idstatus fehlt in neue zuordnung (98801, .98822)
                Dim oImportedTransaction As clAccountTransaction = ConvertToTransaction(Datablock, oDataRow, oCols)

                If bDebug Then
                    mdTracer.Trace("DebugAnschlusssuche", String.Format("Datum {0}: Saldo {1}, EndSaldo {2} Amount {4} {3}", oImportedTransaction.Valutadate, oImportedTransaction.Saldo, oImportedTransaction.EndSaldo, oImportedTransaction.Currency, oImportedTransaction.Amount))
                End If

                'welches Konto ist das? Wenn nur eins bekannt, ist das zugeordnet.
                Dim foundAnschlussCandidate As clAnschluss = Nothing
                ' With a statement account number, the account must match by account number, IBAN
                ' or FinTS account number; otherwise the row is skipped and its number is noted.
                ' Without one, the row goes to the only account when exactly one is known and is
                ' skipped when there are several.
                If IsNotEmpty(oImportedTransaction.ProductAccountNumber) Then
                    foundAnschlussCandidate = arrAutomaticAnschluss.Find(Function(k) clBanks.CompareKontoNr(k.Konto.AccountNumber, oImportedTransaction.ProductAccountNumber) OrElse clBanks.CompareIBAN(k.Konto.IBAN, oImportedTransaction.ProductAccountNumber) OrElse clBanks.CompareString(k.Konto.FintsAccountNo, oImportedTransaction.ProductAccountNumber))
                    If foundAnschlussCandidate Is Nothing Then
                        'das konto existiert gar nicht in BT! Transaktion überspringen!
                        mdTracer.TraceWarn(String.Format("Es konnte kein BT-Konto zur Transaktion mit der Konto-Nr/IBAN {0} gefunden werden. Der Transaktionsimport wird übersprungen", oImportedTransaction.ProductAccountNumber))
                        If Not lstDeferredAccounts.Contains(oImportedTransaction.ProductAccountNumber) Then
                            lstDeferredAccounts.Add(oImportedTransaction.ProductAccountNumber)
                        End If
                    End If

                ElseIf arrAutomaticAnschluss.Count = 1 Then
                    '20230227: der zweig wurde entfernt, der war falsch. Diese Koontozuordnung ist notwendig, wenn arrKto=nothing aufgrund eines Konvertierungsfehler 
                    '(die KOntozuordnungen MUSS wegfallen), wenn dem Bankzugang nur ein BT-Konto zugeordnet ist
                    foundAnschlussCandidate = arrAutomaticAnschluss.Item(0)
                End If

                If foundAnschlussCandidate IsNot Nothing Then
                    ' Every matched transaction gets the run's number and takes owner, fund ID and
                    ' counter account from the matched account. A zero amount marks it as done
                    ' right away.
                    oImportedTransaction.Transaktion = nTransactionNo

                    'locate Konto
                    oImportedTransaction.FondsID = foundAnschlussCandidate.Konto.Owner
                    oImportedTransaction.Owner = foundAnschlussCandidate.Konto.Owner
                    oImportedTransaction.GegenKonto = foundAnschlussCandidate.Konto.ID

                    If oImportedTransaction.Amount = 0 Then oImportedTransaction.Done = True
                    'anschlusssuche:
                    'jede währung kann, muss aber nicht, einen anschluss haben und diese immer selbständig (und translations dienen der steuerbarkeit, somit kann
                    'eine MTW-währung genauso einen anschluss besitzen wie auch leer bleiben)
                    Dim oCurrency = foundAnschlussCandidate.GetAnschlussCurrency(oImportedTransaction.Currency)
                    ' With no continuation for this currency, a default one is derived from the
                    ' row itself. The opening balance is EndSaldo - Amount, and the start date is
                    ' shifted by -1 from the execution date through ShiftDate; for example,
                    ' EndSaldo 1000 and Amount 200 give 800. It is created as resolved, so rows of
                    ' this currency are not filtered.
                    If oCurrency Is Nothing Then
                        '20220323: Transaktionen identifizieren. Anschluss bei gleichzeitiger Buchung (bis zu 2), wenn diese mit gleichem saldo angeschlossen ist
                        'kein Anschluss, Defaultanschluss setzen:
                        foundAnschlussCandidate.AddAnschlussCurrency(New clAnschlussCurrency With {
                            .Currency = oImportedTransaction.Currency,
                            .StartSaldo = oImportedTransaction.EndSaldo - oImportedTransaction.Amount,
                            .StartDate = ShiftDate(MakeDate(oImportedTransaction.Executiondate), -1),
                            .AutomatischerAnschluss = False
                            })
                        oCurrency = foundAnschlussCandidate.GetAnschlussCurrency(oImportedTransaction.Currency)
                    End If

                    ' Continuation search runs only while the currency's point is unresolved and
                    ' the caller has enabled it. Skipped are rows with a ParentID, rows whose
                    ' opening balance EndSaldo - Amount differs from StartSaldo, and rows dated
                    ' before StartDate. For example, with StartSaldo 1500, a row with EndSaldo
                    ' 1320 and Amount -180 opens at 1500 and is accepted.
                    If oCurrency.AutomatischerAnschluss Then
                        '20220323: moveup/down: sonst nullvergleich immer fehlerhaft (EndSaldo ist (sehr) selten Null 
                        If bAutomatischerAnschluss Then
                            If Not foundAnschlussCandidate.NeueBuchungenVorhanden Then
                                ' Set by the first checked row dated after the continuation date.
                                ' The summary after the loop uses it to tell 'nothing new' apart
                                ' from 'new rows, but none saved'.
                                foundAnschlussCandidate.NeueBuchungenVorhanden = MakeDate(oImportedTransaction.Executiondate) > oCurrency.StartDate
                            End If

                            '22b dieser Kontrolle ist immer in Ordnung: sie hilft aber nur, die erste Transaktion zu filtern
                            '    der ALLES ist immer das selbe
                            If IsNotEmpty(oImportedTransaction.ParentID) OrElse oImportedTransaction.EndSaldo - oImportedTransaction.Amount <> oCurrency.StartSaldo Then
                                Continue For
                            End If

                            '27.01.2022: siehe Systemfehlerforum: wenn bereits eine umsatz nach dem Anschluss liegt,
                            'dann in einiger Umsätze gleiches Saldo
                            Dim oDiff = MakeDate(oImportedTransaction.Executiondate) - oCurrency.StartDate
                            If oDiff.TotalDays < 0 Then
                                Continue For
                            End If

                            mdTracer.Trace("ImportTransactions", String.Format("MT940, Anschluss gefunden! {1:N2} {0:d}", oImportedTransaction.Executiondate, oImportedTransaction.Amount))
                            ' The first accepted row resolves the point, so all later rows of this
                            ' currency are imported without the balance comparison.
                            oCurrency.AutomatischerAnschluss = False
                        End If
                    End If

                    ' A hash that already exists is either skipped (bIgnoreDuplicateLines) or kept
                    ' with ErrorMsg enDuplicateHash. In the second case the row is still saved
                    ' further down.
                    If oImportedTransaction.CheckHashExist Then
                        mdTracer.Trace("ImportTransactions", "Duplikat erkannt (Hash)")
                        If bIgnoreDuplicateLines Then
                            Continue For
                        Else
                            oImportedTransaction.ErrorMsg = clAccountTransaction.enImportErrors.enDuplicateHash
                            _receivedSkipCount += 1

                            ' The first dialog appears once the duplicate count reaches half the
                            ' rows. Answer 1000 aborts the whole import with False; any other
                            ' answer sets _skipAll, so no further dialog appears.
                            If _receivedSkipCount >= _totalResult AndAlso Not _skipMsgShown Then
                                'show confirm dialog
                                _skipMsgShown = True
                                If ShowInfo(Nothing, _T(""), _T(""), Nothing, Nothing,
                                           {_Option("Ja", 1000),
                                           _Option("Nein", 2000)}) = 1000 Then 'ja
                                    Return False
                                Else 'ich will weitermachen
                                    _skipAll = True
                                End If
                            End If

                            ' Without _skipAll, the same question is asked from the first
                            ' duplicate on. Once it is answered with anything but 1000, it is not
                            ' asked again.
                            If _receivedSkipCount >= 1 AndAlso Not _skipAll Then
                                'show confirm dialog
                                If ShowInfo(Nothing, _T(""), _T(""), Nothing, Nothing,
                                           {_Option("Ja", 1000),
                                           _Option("Nein", 2000)}) = 1000 Then 'ja
                                    Return False
                                Else 'ich will weitermachen
                                    _skipAll = True
                                End If
                            End If

                        End If
                    End If
                    '8.10.2019: Check, ob letzte Buchung in BT Vollständig ist (Betrag und Saldo)
                    If oCheckObject IsNot Nothing Then
                        ' Balance check, only while oCheckObject is still collecting. It runs on
                        ' the first row dated after the continuation date, or whose end balance
                        ' equals the continuation balance, and ends by writing the collected rows.
                        If MakeDate(oImportedTransaction.Executiondate) > oCurrency.StartDate OrElse oImportedTransaction.EndSaldo = oCurrency.StartSaldo Then
                            ' When the end balance equals StartSaldo, the database is asked how
                            ' many IB rows match any of the transactions collected so far plus
                            ' this one. If all of them already exist (count = collected + 1) and
                            ' automatic continuation is on, the user decides.
                            If oImportedTransaction.EndSaldo = oCurrency.StartSaldo Then
                                Dim oSQLCount As New clSQLQueryNew(xtbl.IB.Table, enSqlFlags.None)
                                oSQLCount.Fields.Add(New clSQLQueryNew.clGroupFunctionField("68000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
                                Dim orFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
                                oSQLCount.Where.Parts.Add(orFilter)
                                For Each oTrans In lstimportTransactions
                                    orFilter.Parts.Add(GetSingleIBTransactionsFilter(oTrans))
                                Next
                                orFilter.Parts.Add(GetSingleIBTransactionsFilter(oImportedTransaction))

                                'gibts doppelte buchungen aufgrund von anschlu+ (ein bankzugang ist mehreren bt angeschlossen und bt doubleten nicht feststellbar)
                                If bAutomatischerAnschluss AndAlso Datablock.GetDataEngine.GetIntFromQuery(oSQLCount) = lstimportTransactions.Count + 1 Then

                                    ' Answer 3000 aborts with False. Answer 2000 takes the
                                    ' collected rows back out of the add count, discards them
                                    ' together with oCheckObject so they are never written, and
                                    ' skips this row; later rows are then saved directly. Answer
                                    ' 1000 keeps everything.
                                    Dim oResult As Integer = ShowInfo(Nothing,
                                                                      _T("Doppelte Buchung"),
                                                                      _T("Es scheint als wäre diese Buchung bereits vorhanden. Soll sie trozdem importiert werden?"),
                                                                      _T(""), String.Join(vbCrLf, lstimportTransactions.Union({oImportedTransaction}).Select(Function(oIB) oIB.ToString).ToArray), {_Option("Ja Buchungen importieren", 1000),
                                           _Option("Nein, Buchungen überspringen", 2000),
                                           _Option("Abbrechen", 3000)})
                                    If oResult = 3000 Then
                                        Return False
                                    End If
                                    If oResult = 2000 Then
                                        oRights(Datablock.TableMap.Item("68")).CountAdd -= lstimportTransactions.Count
                                        lstimportTransactions.Clear()
                                        oCheckObject = Nothing
                                        Continue For
                                    End If
                                End If
                            End If

                            '20210916
                            'die 429897 wurde gelöscht/ geändert seit dem letzen Import
                            'das checkt nur, ob das ERSTE ODER LETZTE im SQL ein neues saldo hat und nicht immere, das ZWEITE! (wenn erstes und das ZWEITE nach langer zeit dran kommt, ändert
                            'sich das folglende Saldo!
                            If oCheckObject IsNot Nothing Then
                                ' After the check the collected rows are written and oCheckObject
                                ' is dropped, so this check runs at most once per import.
                                oCheckObject.Save(Datablock, Nothing, Nothing, True)
                                oCheckObject = Nothing
                            End If
                        End If
                    End If

                    ' Counted for every transaction that reaches saving, including duplicates kept
                    ' with an error; the summary after the loop reads this count.
                    foundAnschlussCandidate.SavedCnt += 1

                    ' A child row with a known collective transaction is reparented to that
                    ' Sammler's Key, and the Sammler is marked as split and done and saved again.
                    ' A row flagged IsBulkTrans becomes the new Sammler for this account,
                    ' replacing the previous one.
                    If IsNotEmpty(oImportedTransaction.ParentID) AndAlso foundAnschlussCandidate.Sammler IsNot Nothing Then
                        'Sammler wird bei deferredProcessing auch bei child gesetzt: 
                        oImportedTransaction.ParentID = foundAnschlussCandidate.Sammler.Key
                        'sammler fehler setzen und saven
                        foundAnschlussCandidate.Sammler.ErrorMsg = clAccountTransaction.enImportErrors.enSplit
                        foundAnschlussCandidate.Sammler.Done = True
                        If oCheckObject IsNot Nothing Then
                            foundAnschlussCandidate.Sammler.SaveBulk(oCheckObject)
                        Else
                            foundAnschlussCandidate.Sammler.Save()
                        End If

                    ElseIf oImportedTransaction.IsBulkTrans Then
                        'bulktrans: Sammler speichern
                        'Der letzte Sammler wird immer weiter verwendet. Er wird aber nur befüllt, wenn er keinen parent hat
                        foundAnschlussCandidate.Sammler = oImportedTransaction

                    End If
                    lstimportTransactions.Add(oImportedTransaction)
                    ' Saved into oCheckObject while it exists, otherwise written immediately. The
                    ' add counter of table 68 counts it either way.
                    If oCheckObject IsNot Nothing Then
                        oImportedTransaction.SaveBulk(oCheckObject)
                    Else
                        oImportedTransaction.Save()
                    End If
                    oRights(Datablock.TableMap.Item("68")).CountAdd += 1

                    ' Cancellation is only checked after a row has been saved; rows left by
                    ' Continue For earlier in the iteration bypass this check.
                    If oProgress.UserTerminated Then
                        Return False
                    End If
                End If
            Next

            '20210916:
            If oCheckObject IsNot Nothing Then
                ' Writes the rows still collected when no balance check was triggered during the
                ' loop.
                oCheckObject.Save(Datablock, Nothing, Nothing, True)
            End If


            For Each oAk In arrAutomaticAnschluss
                'Fehlermeldung, falls keine Daten, weil anfangssaldo bereits belegt war
                If oAk.AutomatischerAnschluss Then
                    ' Warns per account when a continuation was still expected and rows newer than
                    ' the continuation date arrived, but none was saved. The message shows the
                    ' stored continuation points.
                    If bAutomatischerAnschluss AndAlso oAk.NeueBuchungenVorhanden AndAlso oAk.SavedCnt = 0 Then
                        Dim strTitel = _T("Keine Buchungen importiert"),
                        strMsg = _T("Der MT940-Import wurde ausgeführt, die eingelesenen Datensätze waren aber bereits abgebucht.") &
                        vbCrLf &
                        _TF("Die letzte Buchung im System: {0}",
                             oAk.GetAnschlussCurrencyInfo)
                        ShowInfo(CType(Nothing, clFormWrapper), strTitel, strMsg)
                        oProgress.AddInfo(strTitel & vbCrLf & strMsg)
                    End If
                End If
            Next

            ' Unknown statement accounts are only reported when the accounts came from the
            ' database, and only unless the debug flag suppresses it. The text differs for one
            ' account and for several, which are joined with ', '.
            If lstDeferredAccounts.Count > 0 AndAlso arrKto Is Nothing Then
                If Not IsDebugFlagTrue("DISABLE_110444_WARNING_FOR_UNFOUND_BANK_ACCOUNTS", False) Then
                    Dim strMsg As String
                    If lstDeferredAccounts.Count = 1 Then
                        strMsg = _TF("Es wurden Daten für das Konto-Nr/IBAN {0} empfangen. Diesem Bankzugang ist aber kein passendes BT-Konto zugeordnet. Die betreffenden Buchungen wurden übersprungen.", lstDeferredAccounts.Item(0))
                    Else
                        strMsg = _TF("Es wurden Daten für folgende Konto-Nr/IBAN {0} empfangen. Diesem Bankzugang sind aber keine passenden BT-Konten zugeordnet. Die betreffenden Buchungen wurden übersprungen.", String.Join(", ", lstDeferredAccounts.ToArray))
                    End If

                    ShowHint(strMsg)
                    oProgress.AddInfo(strMsg)
                End If
            End If

        Catch ex As Exception
            ' Any exception ends the import with False and no message; rows already written stay
            ' written.
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Builds an AND filter that matches a stored IB row on counter account, currency, amount, both
    ''' dates, text code, text content, end balance and owner. ImportTransactions ORs one such
    ''' filter per transaction into its count query.
    ''' </summary>
    Private Shared Function GetSingleIBTransactionsFilter(oTransToCheck As clAccountTransaction) As clSQLQueryNew.clFilter
        Dim newOrFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        newOrFilter.AddSimplePart("68661", oTransToCheck.GegenKonto)
        newOrFilter.AddSimplePart("68664", oTransToCheck.Currency)
        newOrFilter.AddSimplePart("68802", oTransToCheck.Amount)
        newOrFilter.AddSimplePart("68803", oTransToCheck.Executiondate)
        newOrFilter.AddSimplePart("68804", oTransToCheck.Valutadate)
        newOrFilter.AddSimplePart("68808", oTransToCheck.TextCode)
        newOrFilter.AddSimplePart("68810", oTransToCheck.TextContent)
        newOrFilter.AddSimplePart("68814", oTransToCheck.EndSaldo)
        newOrFilter.AddSimplePart("68999", oTransToCheck.Owner)
        Return newOrFilter
    End Function

    ''' <summary>
    ''' Loads the script code stored for strProcedureName (field 62001 grouped, filtered by 62000),
    ''' decodes it with mdDeEncode.Decode and creates a script instance with the import context
    ''' added under the names vb, IsRealImport, Rights, Columns, Product and ContainsProductColumn.
    ''' The query and the decoding run outside the Try, so their errors reach the caller. Failures
    ''' while creating the instance are shown and yield Nothing.
    ''' </summary>
    Public Shared Function InitImportCustomerContractScript(DataBlock As clDataBlock, strProcedureName As String, bReal As Boolean, Rights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights), Columns As Dictionary(Of String, String), strProduct As String, bContainsProductColumn As Boolean) As mdBaseScripts.BaseImportCustomerContract
        'changed 05.06.2013
        Dim oSQL As New clSQLQuery(DataBlock)
        oSQL.AddField("62001", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField)
        oSQL.AddSimpleWhereClause("62000", strProcedureName)
        Dim strCode As String = mdDeEncode.Decode(DataBlock.DataEngine.GetStrFromQuery(oSQL))
        Try
            Dim oImpScript As mdBaseScripts.BaseImportCustomerContract = ScriptManager.GetScriptInstance(DataBlock, strCode, "frmImport.RunImportCustomerContractScript:" & strProcedureName)
            oImpScript.AddObject("vb", New clVBA(DataBlock, "frmImport:RunImportCustomerContractScript"))
            oImpScript.AddObject("IsRealImport", bReal)
            oImpScript.AddObject("Rights", Rights)
            oImpScript.AddObject("Columns", Columns)
            oImpScript.AddObject("Product", strProduct)
            oImpScript.AddObject("ContainsProductColumn", bContainsProductColumn)
            Return oImpScript

        Catch ex As Exception
            ShowError(ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Maps each column name to a field ID by the first rule that applies. A 5-character name known
    ''' to FieldMap is used as is. A name with '_' as its third character, or a last dot-separated
    ''' part of that form, is resolved through FieldIDbyRealName. For tables named '*.sta' or
    ''' '*.camt', clMT940Reader supplies the field. Columns without a result are left out; for
    ''' example, 'x.ab_Name' is looked up as 'ab_Name'.
    ''' </summary>
    Public Shared Function AutoAssignColumns(oDataBlock As clDataBlock, oTable As DataTable) As Dictionary(Of String, String)
        Dim oRes As New Dictionary(Of String, String)

        For Each oCol As DataColumn In oTable.Columns
            Dim strFieldName As String = oCol.ColumnName
            Dim strFieldID As String = Nothing
            ' Field xyz mit Kürzel (aus Queryfields
            Dim strRightpartDot As String = If(strFieldName.Contains("."), strFieldName.Split("."c).Last, "")

            If strFieldName.Length = 5 AndAlso oDataBlock.FieldMap.ContainsKey(strFieldName) Then
                strFieldID = strFieldName
            ElseIf strFieldName.Length > 2 AndAlso strFieldName.Substring(2, 1) = "_" Then
                strFieldID = oDataBlock.FieldMap.FieldIDbyRealName(strFieldName)
            ElseIf strRightpartDot.Length > 2 AndAlso strRightpartDot.Substring(2, 1) = "_" Then
                strFieldID = oDataBlock.FieldMap.FieldIDbyRealName(strRightpartDot)

            ElseIf oTable.TableName.EndsWith(".sta") OrElse oTable.TableName.EndsWith(".camt") Then
                strFieldID = clMT940Reader.GetFieldAssigment(strFieldName)

            End If

            If Not String.IsNullOrEmpty(strFieldID) Then
                oRes.Add(strFieldName, strFieldID)
            End If

        Next

        Return oRes
    End Function


    ''' <summary>
    ''' Holds the per-table rows that one source row produces, keyed by table entry. The constructor
    ''' fills it through SetField, drops tables that received no real value, fills missing owners
    ''' and keys, joins the rows to each other and links the bank account references.
    ''' </summary>
    Public Class clImportRowContainer
        Inherits Dictionary(Of mdFieldmap.TableMap.Entry, clRowData)
        Private moImportConfig As clImportConfiguration

        Public Sub New(DataBlock As clDataBlock, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights), oCols As Dictionary(Of String, String), strProduct As String, bContainsProductColumn As Boolean, oRow As DataRow)
            Me.New(DataBlock, oRights, oCols, strProduct, bContainsProductColumn, oRow, New clImportConfiguration())
        End Sub

        <Obsolete("Use Funtion With ImportConfig")>
        Public Sub New(DataBlock As clDataBlock, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights), oCols As Dictionary(Of String, String), strProduct As String, bContainsProductColumn As Boolean, oRow As DataRow, bDataInDBEncoding As Boolean)
            Me.New(DataBlock, oRights, oCols, strProduct, bContainsProductColumn, oRow, New clImportConfiguration() With {
                .DataInDBEncoding = bDataInDBEncoding
            })
        End Sub

        Public Sub New(DataBlock As clDataBlock, oRights As Dictionary(Of mdFieldmap.TableMap.Entry, clImportRights), oCols As Dictionary(Of String, String), strProduct As String, bContainsProductColumn As Boolean, oRow As DataRow, oImportConfig As clImportConfiguration)
            moImportConfig = oImportConfig

            ' Without a product column, every row gets strProduct through field 20999, which
            ' SetField also copies into 20003, 60007 and 60999.
            If Not bContainsProductColumn Then
                'produkte in ein import nur aktualisieren, wenn die spalte mitimportiert wird, sonst volläufer
                SetField(DataBlock.FieldMap.Item("20999"), strProduct)
            End If

            Dim strTableName As String = oRow.Table.TableName
            For j = 0 To oRow.Table.Columns.Count - 1
                Dim strFeld As String = ""
                Dim strName As String = oRow.Table.Columns(j).ColumnName

                ' A column is looked up by its own name first, then as 'table.column'. Unmapped
                ' columns keep an empty field ID, which is not in FieldMap, so they are skipped.
                If oCols.ContainsKey(strName) Then
                    strFeld = MakeText(oCols(strName))
                ElseIf Not String.IsNullOrEmpty(strTableName) AndAlso oCols.ContainsKey(strTableName + "." + strName) Then
                    strFeld = MakeText(oCols(strTableName + "." + strName))
                End If

                If strFeld = cstrIDKundeVertrag Then '20120531
                    SetField(DataBlock.FieldMap.Item("10000"), oRow(j))
                    SetField(DataBlock.FieldMap.Item("20000"), oRow(j))
                ElseIf DataBlock.FieldMap.ContainsKey(strFeld) Then
                    SetField(DataBlock.FieldMap.Item(strFeld), oRow(j))
                End If
            Next

            'build empty keys:

            'neue Datensätze finden
            Dim newRows As New List(Of clRowData)
            ' Tables that received only empty values, or only the fields 60999, 60000, 60007 and
            ' 60620, are still enPreparedForAdding and are removed here. The separate list is
            ' needed because the dictionary cannot change while it is enumerated.
            For Each oDataRow As clRowData In Me.Values
                If oDataRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
                    newRows.Add(oDataRow)
                End If
            Next
            For Each oDataRow As clRowData In newRows
                'alle die, die bereits enthalten sind rausrechnen
                Me.Remove(oDataRow.Table)
            Next

            'find keys
            For Each oDataRow As clRowData In Me.Values
                ' Owners are only filled for tables covered by oRights. enOwnerVertrieb tables
                ' take their DefaultOwner; enOwnerProdukt tables take strProduct only when the
                ' source has a product column. Other owner types keep an empty owner.
                If String.IsNullOrEmpty(oDataRow.Owner) Then
                    If oRights.ContainsKey(oDataRow.Table) Then
                        'owner finden
                        Select Case oDataRow.Table.OwnerType
                            Case mdFieldmap.enOwnerType.enOwnerVertrieb
                                oDataRow.Owner = oDataRow.Table.DefaultOwner
                            Case mdFieldmap.enOwnerType.enOwnerProdukt
                                If bContainsProductColumn Then
                                    oDataRow.Owner = strProduct
                                End If
                            Case Else

                        End Select

                    End If
                End If
                ' Keys are only generated when adding is allowed for the table, so an update-only
                ' import never creates new keys.
                If String.IsNullOrEmpty(oDataRow.Key) Then
                    If oRights.ContainsKey(oDataRow.Table) AndAlso oRights(oDataRow.Table).AllowAdd Then
                        Select Case oDataRow.Table.TableID
                            Case "10" 'KunKo: 
                                ' For table 10, the key is first taken from field 20610 of the
                                ' stored table-20 record with the same key and owner. This works
                                ' only when the table-20 row already has a key at this point.
                                ' Without a match, a default key is used.
                                If ContainsKey(DataBlock.TableMap.Item("20")) AndAlso Not String.IsNullOrEmpty(Item(DataBlock.TableMap.Item("20")).Key) Then
                                    'das steht immer 1:1 in KuKo (Optik)
                                    'dom aus 20 suchen
                                    Dim strGefKuvKey As String = MakeText(DataBlock.GetDom("20610", enDOMFunction.DOMFirst, clDataEngine.WhereCollectionFactory({New String() {"20000", Item(DataBlock.TableMap.Item("20")).Key, "20999", Item(DataBlock.TableMap.Item("20")).Owner}}), Nothing))
                                    If Not String.IsNullOrEmpty(strGefKuvKey) Then
                                        oDataRow.Key = strGefKuvKey
                                        Continue For
                                    End If
                                End If
                                oDataRow.Key = DataBlock.GetDefaultKey(oDataRow.Table.TableID, oDataRow.Owner) 'vt17022
                            Case "50" 'ku ist immer 1:1 in Vt
                                oDataRow.Key = DataBlock.GetDefaultKey(oDataRow.Table.TableID, oDataRow.Owner) 'vt17022
                            Case "20" 'ku ist immer 1:1 in Vt
                                oDataRow.Key = DataBlock.GetDefaultKey(oDataRow.Table.TableID, oDataRow.Owner) 'vt17022
                            ' For B0, every other row with a key and an owner is checked for a
                            ' field named TableID + '6B0', and its stored value becomes the B0
                            ' key. A second non-empty reference found after a key was taken
                            ' throws. When none is found, a new counter value is used.
                            Case "B0" 'kopfdaten
                                'versuchen, ddasselbe kunddatum in einer anderen tabelle bereits geladen ist
                                'in diesem Fall übernehmen
                                'damit werden zwei kunden auf basis einer Kundennummer zusammengeladen
                                For Each oKVP In Me
                                    If oKVP.Key.TableID <> "B0" AndAlso Not IsEmpty(oKVP.Value.Key) AndAlso Not IsEmpty(oKVP.Value.Owner) Then
                                        Dim oField = oKVP.Key.Fields.Find(Function(oFME) oFME.FieldID = oKVP.Key.TableID & "6B0")
                                        If oField IsNot Nothing Then
                                            Dim strKdKey As String = MakeText(DataBlock.GetDomFirst(oField.FieldID, New String()() {New String() {oKVP.Key.KeyField.FieldID, oKVP.Value.Key}, New String() {oKVP.Key.OwnerField.FieldID, oKVP.Value.Owner}}))
                                            If IsNotEmpty(oDataRow.Key) AndAlso IsNotEmpty(strKdKey) Then
                                                Throw New MimevelException("Unterschiedliche Adressreferenzen gefunden.")
                                            End If
                                            If IsEmpty(oDataRow.Key) AndAlso IsNotEmpty(strKdKey) Then
                                                oDataRow.Key = strKdKey
                                            End If

                                        End If
                                    End If
                                Next

                                If Not IsEmpty(oDataRow.Key) Then
                                    Continue For
                                End If

                                oDataRow.Key = DataBlock.GetDataEngine.CounterValue(DataBlock, oDataRow.Table.KeyField)
                            Case Else
                                ' Other tables only get a key when their key field is an
                                ' enAutoCounterXP counter. Otherwise the row keeps an empty key,
                                ' and ImportDataOneRowHelper skips it.
                                If oDataRow.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterXP Then
                                    oDataRow.Key = DataBlock.GetDataEngine.CounterValue(DataBlock, oDataRow.Table.KeyField)
                                End If
                        End Select
                    End If
                End If
            Next
            'daten richtig linken
            For Each oDataRow As clRowData In Me.Values
                ' Each row gets a join to every other row that has a key, so n rows lead to up to
                ' n*(n-1) AddJoin calls.
                For Each oDataRow2 As clRowData In Me.Values
                    If oDataRow2 IsNot oDataRow Then
                        If Not String.IsNullOrEmpty(oDataRow2.Key) Then
                            oDataRow.AddJoin(oDataRow2)
                        End If
                    End If
                Next
            Next


            '20111225: Bankverbidung automatisch zuordnen aufgrund von Empfänger
            '20211103: erweitert um Bei Bankverbindung: Inhaber aus Kontoinhaber übernehmen  (alte usage: kd/vt subusage: kd/vt)
            If ContainsKey(xtbl.KV.Table) Then
                ' When the source row contains a KV record, its key is written into the
                ' referencing field of the other rows: into ZK and BE with UseNewBankAccountUsage,
                ' otherwise into VT and BE. BE combined with AD or ZK (new usage), or with KU or
                ' VT (old usage), throws instead.
                If Settings.DBProps.UseNewBankAccountUsage.Value Then
                    If (ContainsKey(xtbl.AD.Table) OrElse ContainsKey(xtbl.ZK.Table)) AndAlso ContainsKey(xtbl.BE.Table) Then Throw New MimevelException(_T(""))
                    If ContainsKey(xtbl.ZK.Table) Then
                        Me.Item(xtbl.ZK.Table).SetFieldData("196B2", Me.Item(xtbl.KV.Table).Key, False)

                    End If

                    If ContainsKey(xtbl.BE.Table) Then
                        Me.Item(xtbl.BE.Table).SetFieldData("506B2", Me.Item(xtbl.KV.Table).Key, False)
                    End If

                Else
                    If (ContainsKey(xtbl.KU.Table) OrElse ContainsKey(xtbl.VT.Table)) AndAlso ContainsKey(xtbl.BE.Table) Then Throw New MimevelException(_T(""))
                    If ContainsKey(xtbl.VT.Table) Then
                        Me.Item(xtbl.VT.Table).SetFieldData("206B2", Me.Item(xtbl.KV.Table).Key, False)
                    End If

                    If ContainsKey(xtbl.BE.Table) Then
                        Me.Item(xtbl.BE.Table).SetFieldData("506B2", Me.Item(xtbl.KV.Table).Key, False)
                    End If
                End If
            End If


        End Sub

        ''' <summary>
        ''' Convenience overloads: one unpacks a clFieldData, the other resolves the ID through the
        ''' global FieldMap. Both end in the entry-based SetField.
        ''' </summary>
        Public Sub SetField(oData As clRowData.clFieldData)
            SetField(oData.Field, oData.Value)
        End Sub
        Public Sub SetField(strField As String, oData As Object)
            SetField(FieldMap.Item(strField), oData)
        End Sub
        ''' <summary>
        ''' Sets one field and the fields tied to it. For a non-DBNull value, the four product and
        ''' transfer fields are kept equal, and the four customer and contract number fields put the
        ''' DefaultOwner of 10000's table into their owner fields. The field itself is always
        ''' written, DBNull included.
        ''' </summary>
        Public Sub SetField(oField As mdFieldmap.FieldMap.Entry, oData As Object)
            Dim strKunde As String

            Dim oTe As mdFieldmap.TableMap.Entry
            oTe = oField.Table

            If Not IsDBNull(oData) Then
                Select Case oField.FieldID
                    Case "60999", "60007", "20999", "20003"
                        'transfernummer oder produkt

                        SetFieldReal(oTe.FieldMap.Item("20003"), oData)
                        SetFieldReal(oTe.FieldMap.Item("60007"), oData)
                        SetFieldReal(oTe.FieldMap.Item("60999"), oData)
                        SetFieldReal(oTe.FieldMap.Item("20999"), oData)

                        Exit Select

                    Case "10000", "20610", "50000", "20650"
                        'kundenummer/vertragsnummer
                        strKunde = oTe.FieldMap.Item("10000").Table.DefaultOwner
                        SetFieldReal(oTe.FieldMap.Item("10999"), strKunde)
                        SetFieldReal(oTe.FieldMap.Item("20710"), strKunde)
                        SetFieldReal(oTe.FieldMap.Item("50999"), strKunde)
                        SetFieldReal(oTe.FieldMap.Item("20750"), strKunde)
                End Select
            End If

            SetFieldReal(oField, oData)

            'Datenbezug joins setzen:
            If Not IsDBNull(oData) AndAlso Not IsNothing(oData) AndAlso (Not TypeOf oData Is String OrElse Not String.IsNullOrEmpty(oData)) Then
                ' Only a real value (not DBNull, Nothing or an empty string) is propagated along
                ' joins flagged UseForUI, in both directions for key and owner pairs, and marks
                ' the table row enReady.
                If Not oField.IsSpecialField Then
                    For Each oJoin In oField.Table.JoinMap
                        If oJoin.UseForUI AndAlso Not oData Is Nothing Then
                            If oJoin.Field1 = oField.FieldID Then
                                SetFieldReal(oField.Table.FieldMap.Item(oJoin.Field2), oData)
                            End If
                            If oJoin.Field2 = oField.FieldID Then
                                SetFieldReal(oField.Table.FieldMap.Item(oJoin.Field1), oData)
                            End If
                            If oJoin.Owner1 = oField.FieldID Then
                                SetFieldReal(oField.Table.FieldMap.Item(oJoin.Owner2), oData)
                            End If
                            If oJoin.Owner2 = oField.FieldID Then
                                SetFieldReal(oField.Table.FieldMap.Item(oJoin.Owner1), oData)
                            End If
                        End If
                    Next
                End If

                ' Values in these four fields alone leave the row enPreparedForAdding, so the
                ' constructor drops such a row, for example a table whose only value came from
                ' field 60999.
                If Not IsOneOf(oField.FieldID, {"60999", "60000", "60007", "60620"}) Then
                    Me(oTe).Status = clRowData.enRowStatus.enReady
                End If
            End If
        End Sub

        ''' <summary>
        ''' Creates the table's row on first use and writes one value into it, converted according
        ''' to the import configuration. Any exception, including the decimal-point argument check,
        ''' is caught here, so a value that fails to convert leaves the field unset without notice.
        ''' </summary>
        Private Sub SetFieldReal(oField As mdFieldmap.FieldMap.Entry, oData As Object)
            Try

                Dim oTe As mdFieldmap.TableMap.Entry
                oTe = oField.Table
                If Not ContainsKey(oTe) Then
                    Me.Add(oTe, New clRowData(oTe))
                End If
                ' A row that has become enReady is never downgraded; any other row is marked as a
                ' pending add.
                If Me(oTe).Status <> clRowData.enRowStatus.enReady Then
                    Me(oTe).Status = clRowData.enRowStatus.enPreparedForAdding
                End If
                '18.01.2023:
                If oField.FieldType = mdFieldmap.enFieldType.enFloat AndAlso IsNotEmpty(moImportConfig?.DecimalPoint) Then
                    ' String values of float fields are parsed with the German or the English
                    ' number format, depending on DecimalPoint; for example, '1.234,5' with ','
                    ' gives 1234.5. Values that are already numbers pass unchanged.
                    If moImportConfig.DecimalPoint?.IsAnyOf(",", ".") = False Then
                        Throw New ArgumentException("decimalpoint can only be "","" or """"")
                    End If
                    If TypeOf oData Is String Then
                        If moImportConfig.DecimalPoint = "," Then
                            oData = Double.Parse(MakeText(oData), mdGlobals.NumberFormatGerman)
                        ElseIf moImportConfig.DecimalPoint = "." Then
                            oData = Double.Parse(MakeText(oData), mdGlobals.NumberFormatEnglish)
                        End If
                    End If
                End If
                If oField.FieldType = mdFieldmap.enFieldType.enDate Then
                    ' A configured DateFormat makes string dates parse exactly with that pattern
                    ' under the invariant culture. Text that does not match throws and is caught
                    ' below.
                    If IsNotEmpty(moImportConfig?.DateFormat) Then
                        If TypeOf oData Is String Then
                            oData = DateTime.ParseExact(MakeText(oData), moImportConfig.DateFormat, Globalization.CultureInfo.InvariantCulture.DateTimeFormat)
                        End If
                    End If
                End If

                ' Values that are already in database encoding go through SetFieldDataFromDb only
                ' when the database uses XML field encoding; in every other case the value goes
                ' through SetFieldDataFromUser.
                If moImportConfig?.DataInDBEncoding = True _
                        AndAlso Settings.DBProps.XmlEncodeDatabaseFields = True Then
                    Me(oTe).SetFieldDataFromDb(oField, oData)
                Else
                    Me(oTe).SetFieldDataFromUser(oField, oData)

                End If


            Catch ex As Exception
                'SetField Error
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Per-table permissions and result counters for one import. ImportDataOneRowHelper checks
    ''' AllowAdd and AllowUpdate and raises the counters. ImportTransactions raises CountAdd and
    ''' lowers it when the user skips bookings that already exist.
    ''' </summary>
    Public Class clImportRights
        Public AllowAdd As Boolean
        Public AllowUpdate As Boolean
        Public CountAdd As Integer = 0
        Public CountUpdate As Integer = 0

        Public Sub New(bAllowAdd As Boolean, bAllowUpdate As Boolean)
            AllowAdd = bAllowAdd
            AllowUpdate = bAllowUpdate
        End Sub
    End Class

End Class
