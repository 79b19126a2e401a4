' Implements the batch-posting form's work on fund transactions: reversing (storno) a saved
' posting with an optional correction posting, journaling the listed transactions, closing and
' reopening journal periods, refreshing the list when a filter changes, validating dates, and
' exporting the listed transactions to CSV or XLSX. Journaling and export share one pattern:
' refuse while the current posting has unsaved edits, take a session lock, do the work inside a
' database transaction, then release the lock and requery in Finally. Both loop over
' mTransactions, the list the current filters produced. This code only reads the two period
' fields, which decide which dates are still open for posting.
#Region "Imports"

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports eAgentur.ucCustomFormControls
Imports eAgentur.BaseScripts_DataMod
Imports eAgentur.Fonds_DataModel
Imports mimevel.common.csharp

Imports Formatting = mimevel.common.csharp.Formatting

Imports OutputPro.Core

#End Region ' Imports

Partial Public Class frmStapelBuchung
    Inherits frmManagedForm

    ''' <summary>
    ''' Period end offered for closing by cmdSetJournalingPeriod_Click, which writes it into
    ''' JournalUntil of the accounting mandator or mandators.
    ''' </summary>
    Private mNextJournalPeriod As Date

    ''' <summary>
    ''' End of the closed periods. Document dates on or before it are rejected, and storno dates for
    ''' closed postings are derived from it. Date.MaxValue turns off the closed-period check in
    ''' ctlDocumentDate_LostFocus.
    ''' </summary>
    Private mCurrentJournalPeriod As Date

#Region "Main Tabs"

    ''' <summary>
    ''' Builds the choice list from where the posting's document date falls, then creates a negative
    ''' clone and, if chosen, a positive correction clone. The number after "|" in each choice is
    ''' the value the Select Case below matches against the return value of ShowInfo.
    ''' </summary>
    Private Sub cmdStorno_Click(sender As Object, e As EventArgs) Handles cmdStorno.Click

        If Not CurrentTrans Is Nothing Then

            If IsDirty() Then
                MsgBox(_T("Bitte speichern Sie zuerst die aktuelle Buchung!", Nothing))
                Exit Sub
            End If

            Dim abChoices As New List(Of String)
            Dim strQuestion As String
            Dim strVariableInfo As String = Nothing
            Dim strAdditionalInfo As String = Nothing
            Dim dateStorno As Date = ShiftDate(mCurrentJournalPeriod, 1)
            Dim dateNegativeTransStorno As Date
            Dim bCreatePositiveTrans As Boolean = False
            Dim flds As clRowData.clFieldData() = Nothing

            ' In an open period the reversal keeps the original dating, so only codes 1000 and
            ' 4000 are offered and no date override is set.
            If (CurrentTrans.DocumentDate.Value > mCurrentJournalPeriod) Then
                strQuestion = _T("Möchten Sie eine Korrekturbuchung anlegen?", Nothing)
                abChoices.Add(_T("Nur Storno-Buchung anlegen", Nothing) & "|1000")
                abChoices.Add(_T("Storno- und Korrektur-Buchung", Nothing) & "|4000")
            Else
                ' In a closed period every choice carries a date: dateStorno, and also today when
                ' dateStorno is earlier. For example, with periods closed to the end of March and
                ' today in May, four dated choices plus cancel are shown.
                strQuestion = _T("Die Buchung liegt in einer geschlossenen Periode. Möchten Sie die Buchung zu einem späteren Datum stornieren?", Nothing)
                strVariableInfo = _T("(weitere Hinweise siehe 'Details anzeigen')", Nothing)
                strAdditionalInfo = _TF("Perioden bis {0}/{1:00} geschlossen, Storno/Korrektur kann nur ab {2:d} gebucht werden.", mCurrentJournalPeriod.Year, mCurrentJournalPeriod.Month, dateStorno) & vbCrLf & vbCrLf &
                    _TF("Um die Buchung zum ursprünglichen Datum {0:d} zu stornieren, öffnen Sie zunächst die Buchungsperiode {1}/{2:00} und stornieren dann erneut.",
                        CurrentTrans.DocumentDate.Value, CurrentTrans.DocumentDate.Value.Year, CurrentTrans.DocumentDate.Value.Month)
                abChoices.Add(_TF("Nur Storno-Buchung zum {0:d} anlegen", dateStorno) & "|2000")
                abChoices.Add(_TF("Storno- und Korrektur-Buchung zum {0:d}", dateStorno) & "|5000")
                If dateStorno < Date.Today Then
                    abChoices.Add(_TF("Nur Storno-Buchung zum {0:d} anlegen", Date.Today) & "|3000")
                    abChoices.Add(_TF("Storno- und Korrektur-Buchung zum {0:d}", Date.Today) & "|6000")
                End If
            End If

            ' Code 9000, and any other value that matches no case, ends up in Case Else and leaves
            ' without creating anything.
            abChoices.Add(_T("Buchung nicht stornieren", Nothing) & "|9000")

            Select Case ShowInfo(_T("Storno/Korrektur", Nothing), strQuestion, strVariableInfo, strAdditionalInfo, abChoices.ToArray)

                Case 2000
                    dateNegativeTransStorno = dateStorno

                Case 3000
                    dateNegativeTransStorno = Date.Today

                Case 4000
                    bCreatePositiveTrans = True

                Case 5000
                    bCreatePositiveTrans = True
                    dateNegativeTransStorno = dateStorno

                Case 6000
                    bCreatePositiveTrans = True
                    dateNegativeTransStorno = Date.Today

                ' Code 1000 keeps both defaults: no date override and no positive posting.
                Case 1000
                    'nop

                Case Else
                    Exit Sub

            End Select

            ' Comparing a Date with Nothing compares it with the default Date, so this is true
            ' only when a case assigned a date. The two field ids then get that date on each
            ' clone.
            If dateNegativeTransStorno > Nothing Then
                flds = {New clRowData.clFieldData("60800", dateNegativeTransStorno), New clRowData.clFieldData("60005", dateNegativeTransStorno)}
            End If

            ' The negative clone is saved first. The correction clone reuses the same flds, so
            ' both carry the same date, and SelectLastRow then moves to the newest row.
            AddNew(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoNegative, flds).Save()

            If bCreatePositiveTrans Then
                AddNew(clFondsTransaction_new.enFondsTransactionCloneMode.enCloneForStornoPositive, flds).Save()
            End If

            SelectLastRow()

        End If

    End Sub

    ''' <summary>
    ''' Journals every displayed transaction in one database transaction, giving consecutive
    ''' transaction indexes. The whole step runs under a session lock so concurrent fund
    ''' calculations are blocked.
    ''' </summary>
    Private Sub cmdJournalTransactions_Click(sender As Object, e As EventArgs) Handles cmdJournalTransactions.Click

        If Not CurrentTrans Is Nothing Then

            If IsDirty() Then
                MsgBox(_T("Bitte speichern Sie zuerst die aktuelle Buchung!", Nothing))
                Exit Sub
            End If

            If ShowInfo(_T("Festschreibung von Buchungen", Nothing),
                        _TF("Möchten Sie die angezeigten {0} Buchungen festschreiben?", mTransactions.Count.ToString),
                        _T("Hinweis: Die Festschreibung von Buchungen belastet die Datenbank stark. Andere Benutzer könnten in dieser Zeit evtl. behindert werden, bitte wählen Sie daher einen geeigneten Zeitpunkt für diese Aktion.", Nothing), Nothing,
                        {_T("Buchungen festschreiben", Nothing), _T("Abbruch", Nothing)}) = 1000 Then

                Dim objLockAction As clSessionInfo.clLockAction = Nothing

                ' The lock key is the company of the first fund when several funds are loaded,
                ' that fund's owner when only one is loaded, and the selected accounting
                ' mandator's key when none are loaded.
                If Not Fonds Is Nothing AndAlso Fonds.Count > 0 Then
                    objLockAction = SessionInfo.CreateLockAction(
                            DataBlock.GetDataEngine,
                            clSessionInfo.enLockAction.enFondsCalc,
                            If(Fonds.Count > 1,
                               Fonds(0).Gesellschaft,
                               Fonds(0).Owner),
                            "")
                Else
                    objLockAction = SessionInfo.CreateLockAction(
                            DataBlock.GetDataEngine,
                            clSessionInfo.enLockAction.enFondsCalc,
                            SelectedAccountingMandator.Key,
                            "")
                End If

                ' If the lock cannot be taken, a warning is shown and the method returns before
                ' the Try. So no transaction starts and there is no lock to release.
                If Not objLockAction.LockAction(8) Then
                    objLockAction.ShowWarnMessage(Nothing)
                    Exit Sub
                End If

                Try

                    Using SetHourglass(Nothing)

                        Dim dateNow As Date = Date.Now

                        DataBlock.ExecLayer.BeginTrans(System.Data.IsolationLevel.Unspecified)

                        Using bar = New clProgressCallback(mTransactions.Count, Me)

                            ' Numbering starts at the next free index across all loaded fund
                            ' owners. For example, if it returns 120 for three transactions, they
                            ' get 120, 121 and 122.
                            Dim nTransIndex As Integer = clFondsTransactionSet.GetNextTransactionIndex(DataBlock, Fonds.ConvertAll(Of String)(Function(f) f.Owner).ToArray())

                            For Each trans As clFondsTransaction_new In mTransactions
                                trans.JournalTransaction(dateNow, nTransIndex)
                                nTransIndex += 1
                                bar.Increment(1, Nothing)
                                ' Cancelling only stops the loop. CommitTrans still runs, so the
                                ' transactions journaled before the cancel stay journaled.
                                If bar.UserTerminated Then
                                    Exit For
                                End If
                            Next

                        End Using

                        DataBlock.ExecLayer.CommitTrans()

                    End Using

                Catch ex As Exception
                    ' Any error rolls back all journaling done so far. Finally releases the lock
                    ' and requeries whether or not an error occurred.
                    DataBlock.ExecLayer.RollbackTransIfTransRunning()
                    ShowError(ex, Nothing, True)
                Finally
                    objLockAction.ReleaseAction()
                    Requery()
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Prepares the newly selected tab. The requery is skipped until the form reports Initialized,
    ''' so selecting tabs during setup does not hit the database.
    ''' </summary>
    Private Sub tabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabMain.SelectedIndexChanged

        Dim ctlNewTab As TabPage

        ctlNewTab = tabMain.SelectedTab

        If ctlNewTab Is tabJournal Then
            InitDialogTabJournal()
        End If

        If ctlNewTab Is tabEditDelete Then
            InitDialogTabEdit()
        End If

        If Initialized Then
            Requery()
        End If

    End Sub

#End Region ' Main Tabs

#Region "Buchungen bearbeiten"

    Private Sub gridTrans_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles gridTrans.DataError

        'NOP because no error shown...
        'Using data from multiple queries generate these errors with no functional impact

    End Sub

#Region "Buchungsfilter"

    ''' <summary>
    ''' mbAllowFilterUpdates lets code change several filters in a row without a requery after each
    ''' one, as cmdSetJournalingPeriod_Click does.
    ''' </summary>
    Private Sub filter_edit_Changed() _
            Handles filter_edit_Contract.Changed,
                    filter_edit_Transaction.Changed,
                    filter_edit_Created.Changed,
                    filter_edit_Description.Changed,
                    filter_edit_Account.Changed,
                    filter_edit_DocumentDate.Changed,
                    filter_edit_Journaled.Changed,
                    filter_edit_ForeignCurrency.Changed

        If Initialized AndAlso mbAllowFilterUpdates Then Requery()

    End Sub

    Private Sub filter_new_Changed() _
            Handles filter_new_Created.Changed

    End Sub

    Private Sub filter_journal_Changed() _
            Handles filter_journal_Journaled.Changed,
                    filter_journal_Account.Changed,
                    filter_journal_AccountType.Changed,
                    filter_journal_Created.Changed,
                    filter_journal_Transaction.Changed,
                    filter_journal_Contract.Changed,
                    filter_journal_DocumentDate.Changed

        If Initialized AndAlso mbAllowFilterUpdates Then Requery()

    End Sub

    Private Sub filter_export_Changed() _
            Handles filter_export_Exported.Changed, filter_export_AccountType.Changed,
                    filter_export_Journaled.Changed, filter_export_DocumentDate.Changed,
                    filter_export_Created.Changed, filter_export_Transaction.Changed,
                    filter_journal_Contract.Changed

        ' The export filters also re-run EnableActions before requerying, so the export buttons
        ' follow the new filter state.
        If Initialized AndAlso mbAllowFilterUpdates Then
            EnableActions()
            Requery()
        End If

    End Sub

#End Region ' Buchungsfilter

#Region "Buchungsperiode"

    ''' <summary>
    ''' Closing is refused while the requery for the next period still lists transactions. Otherwise
    ''' JournalUntil is set to mNextJournalPeriod, on the selected mandator when no funds are loaded
    ''' or on each fund's mandator, and InitDialog reloads the periods.
    ''' </summary>
    Private Sub cmdSetJournalingPeriod_Click(sender As Object, e As EventArgs) Handles cmdSetJournalingPeriod.Click

        ' Any answer other than No, not only Yes, goes ahead.
        If MsgBox(_TF("Möchten Sie die Buchungsperiode {0}/{1} schließen?", Year(mNextJournalPeriod).ToString, Month(mNextJournalPeriod).ToString("00")), MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
            Try
                CType(sender, Control).Enabled = False
                ' Updates are blocked while six filters are reset and the document-date filter is
                ' pinned to the next period, then allowed again so that exactly one Requery runs.
                mbAllowFilterUpdates = False
                filter_journal_Account.Checked = False
                filter_journal_AccountType.Checked = False
                filter_journal_Contract.Checked = False
                filter_journal_Created.Checked = False
                filter_journal_DocumentDate.Checked = True
                filter_journal_DocumentDate.SetPeriode(mNextJournalPeriod)
                filter_journal_Transaction.Checked = False

                mbAllowFilterUpdates = True
                Requery()

                If mTransactions.Count > 0 Then
                    MsgBox(_TF("Es wurden {0} nicht festgeschriebene Buchungen gefunden. Die Buchungsperiode kann deshalb nicht geschlossen werden!",
                    mTransactions.Count), MsgBoxStyle.OkOnly)
                    ' Exit Sub inside the Try still runs Finally, which re-enables the button, but
                    ' it skips InitDialog.
                    Exit Sub
                Else
                    If Fonds Is Nothing OrElse Fonds.Count = 0 Then
                        Dim Mand As New clAccountingMandator(DataBlock, SelectedAccountingMandator.Key) With
                        {.JournalUntil = mNextJournalPeriod}
                        Mand.Save()
                    Else
                        For Each f As clFonds In Fonds
                            f.AccountingMandator.JournalUntil = mNextJournalPeriod
                            f.AccountingMandator.Save()
                        Next
                    End If
                End If
            Finally
                CType(sender, Control).Enabled = True
            End Try

            InitDialog(Nothing, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Reopens the latest closed period by setting JournalUntil back to the month end of the month
    ''' before mCurrentJournalPeriod. For example, a closed end of 31 March becomes 28 or 29
    ''' February via AddMonths(-1) and ShiftDateToLastOfMonth, which opens March again.
    ''' </summary>
    Private Sub cmdResetJournalingPeriod_Click(sender As Object, e As EventArgs) Handles cmdResetJournalingPeriod.Click

        If MsgBox(_TF("Möchten Sie die Buchungsperiode {0}/{1} wieder öffnen?", Year(mCurrentJournalPeriod).ToString, Month(mCurrentJournalPeriod).ToString("00")), MsgBoxStyle.YesNo) <> MsgBoxResult.No Then
            Try
                CType(sender, Control).Enabled = False

                If Fonds Is Nothing OrElse Fonds.Count = 0 Then
                    Dim Mand As New clAccountingMandator(DataBlock, SelectedAccountingMandator.Key) With
                    {.JournalUntil = ShiftDateToLastOfMonth(mCurrentJournalPeriod.AddMonths(-1))}
                    Mand.Save()
                Else
                    For Each f As clFonds In Fonds
                        f.AccountingMandator.JournalUntil = ShiftDateToLastOfMonth(mCurrentJournalPeriod.AddMonths(-1))
                        f.AccountingMandator.Save()
                    Next
                End If
            Finally
                CType(sender, Control).Enabled = True
            End Try

            InitDialog(Nothing, Nothing)
        End If

    End Sub

#End Region ' Buchungsperiode

    ''' <summary>
    ''' Checks run in order and the first failure wins: empty date, date inside a closed period,
    ''' year before 2000, year after the current year plus ten. In 2025 a 2035 date passes and a
    ''' 2036 date fails. The result is stored on the validator and shown at once.
    ''' </summary>
    Private Sub ctlDocumentDate_LostFocus(sender As Object, e As EventArgs) Handles ctlDocumentDate.LostFocus

        If mbAllowDataChecks AndAlso Not CurrentTrans Is Nothing Then

            Dim result As New clControlValidatorResult, nMaxYear As Integer

            nMaxYear = Now.Year + 10

            If Not ctlDocumentDate.DateValue.HasValue Then
                result.Message = _T("Das Belegdatum darf nicht leer sein.", Nothing)
                result.Result = clControlValidatorResult.enValidationResult.enError
            ElseIf mCurrentJournalPeriod < Date.MaxValue AndAlso ctlDocumentDate.DateValue.Value <= mCurrentJournalPeriod Then
                result.Message = _TF("Die Buchungsperioden sind bis zum {0} geschlossen. Sie müssen entweder zuerst die Periode wieder öffnen oder ein anderes Datum eingeben.", mCurrentJournalPeriod.ToString("d"))
                result.Result = clControlValidatorResult.enValidationResult.enError
            ElseIf ctlDocumentDate.DateValue.Value.Year < 2000 Then
                result.Message = _TF("Das Datum darf nicht vor dem {0:d} liegen.", New Date(630822816000000000))
                result.Result = clControlValidatorResult.enValidationResult.enError
            ElseIf ctlDocumentDate.DateValue.Value.Year > nMaxYear Then
                result.Message = _TF("Das Datum darf nicht nach dem {0:d} liegen.", New Date(nMaxYear, 12, 31))
                result.Result = clControlValidatorResult.enValidationResult.enError
            Else
                result.Result = clControlValidatorResult.enValidationResult.enOK
            End If

            valDocumentDate.ValidationResult = result

            valDocumentDate.Refresh()

        End If

    End Sub

#End Region ' Buchungen bearbeiten

#Region "Buchungen exportieren"

    ''' <summary>
    ''' enSingleLine writes one row per transaction with both account and contra account.
    ''' enDoubleLine writes two rows, the second with the contra account and the negated amount.
    ''' </summary>
    Private Enum enFileStyle
        enSingleLine
        enDoubleLine
    End Enum

    ''' <summary>
    ''' Both export buttons run here. The real export marks each transaction as exported in a
    ''' database transaction and names the file under the configured export path. The test export
    ''' writes a temporary file, marks nothing and tags descriptions as preliminary.
    ''' </summary>
    Private Sub cmdExportTransactions_Click(sender As Object, e As EventArgs) Handles cmdExportTransactionsTest.Click, cmdExportTransactions.Click

        ' Automatisches Speichern nur beim Übertragen-Export, nicht beim Probeexport
        Dim bFromExportTab As Boolean = sender Is cmdExportTransactions

        If Not CurrentTrans Is Nothing Then

            If IsDirty() Then
                MsgBox(_T("Bitte speichern Sie zuerst die aktuelle Buchung!", Nothing))
                Exit Sub
            End If

            If MsgBox(_TF("Möchten Sie die angezeigten {0} Buchungen exportieren?", mTransactions.Count.ToString), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                Dim objLockAction As clSessionInfo.clLockAction = Nothing

                If Not Fonds Is Nothing AndAlso Fonds.Count > 0 Then
                    objLockAction = SessionInfo.CreateLockAction(
                            DataBlock.GetDataEngine,
                            clSessionInfo.enLockAction.enFondsCalc,
                            If(Fonds.Count > 1,
                               Fonds(0).Gesellschaft,
                               Fonds(0).Owner),
                            "")
                Else
                    objLockAction = SessionInfo.CreateLockAction(
                            DataBlock.GetDataEngine,
                            clSessionInfo.enLockAction.enFondsCalc,
                            SelectedAccountingMandator.Key,
                            "")
                End If

                If Not objLockAction.LockAction(8) Then
                    objLockAction.ShowWarnMessage(Nothing)
                    Exit Sub
                End If

                Dim strExportType As String = "csv"
                ' XLSX is used only when the setting is exactly "XLSX"; any other value gives csv.
                If Settings.DBProps.DefaultDataTableExportFormat = "XLSX" Then strExportType = "xlsx"

                ' Extra export fields come from a setting split on spaces, commas and semicolons
                ' with empty entries dropped, so "A, B;C" yields A, B and C.
                Dim additionalFields = MakeText(Settings.DBProps.AdditionalFieldsForExport.Value).Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)

                Try

                    Using bar As New clProgressCallback(mTransactions.Count, Me)
                        Using SetHourglass(Nothing)
                            Dim strFileName As String = ""

                            If bFromExportTab Then
                                DataBlock.ExecLayer.BeginTrans(System.Data.IsolationLevel.Unspecified)

                                Dim dateNow As Date = Date.Now

                                ' The maximum is raised because marking and writing each step once
                                ' per transaction. This keeps the bar consistent over both passes.
                                bar.ProgressMax += mTransactions.Count
                                bar.Message = _T("Buchungen als exportiert markieren", Nothing)

                                For Each trans As clFondsTransaction_new In mTransactions
                                    trans.ExportTransaction(dateNow)
                                    bar.Increment(1, Nothing)
                                    If bar.UserTerminated Then
                                        ' Throwing, rather than leaving the loop, sends control to
                                        ' Catch, whose rollback undoes every mark already made.
                                        Throw New mimevel.common.Exceptions.MimevelException(_T("Abbruch durch Benutzer. Es wurden keine Buchungen exportiert.", Nothing))
                                    End If
                                Next

                                ' The export marks are committed before the file is written. An
                                ' error while writing the file therefore finds no running
                                ' transaction to roll back.
                                DataBlock.ExecLayer.CommitTrans()

                                ' Der Anzeiger muss Datei und Pfad variabel füllen nach den einstellungen der Buchhaltungseinstellung / Administration
                                If Not Fonds Is Nothing AndAlso Fonds.Count > 0 Then
                                    ' The file name is "Export_", then the company or owner key
                                    ' chosen the same way as the lock key, then a
                                    ' year-month-day_hour-minute-second timestamp. The name goes
                                    ' through BeautifyName, and the extension is csv or xlsx.
                                    strFileName = Settings.DBProps.ExportPath.FixedPathValue & BeautifyName("Export_" & If(Fonds.Count > 1, Fonds(0).Gesellschaft, Fonds(0).Owner) & "_" & dateNow.ToString("yyyyMMdd_HHmmss"), True) & "." & strExportType
                                ElseIf Not SelectedAccountingMandator Is Nothing Then
                                    strFileName = Settings.DBProps.ExportPath.FixedPathValue & BeautifyName("Export_" & SelectedAccountingMandator.Key & "_" & dateNow.ToString("yyyyMMdd_HHmmss"), True) & "." & strExportType
                                Else
                                    ShowHint(_T("Es ist kein Buchhaltungsmandant ausgwählt. Die Buchungen können nicht exportiert werden", Nothing))
                                End If
                            Else
                                ' A test export gets a temporary file with the chosen extension,
                                ' which ExportRows later uses to pick the writer.
                                strFileName = GetTemporaryFileName(strExportType, False, "", "").BuildUp()
                            End If

                            ' testMode is true only for the test button.
                            ' Settings.DBProps.ExportBuchungenNegieren decides whether amounts are
                            ' written with their sign flipped.
                            ExportRows(bar, strFileName, If(radioFileSingleLine.Checked, enFileStyle.enSingleLine, enFileStyle.enDoubleLine), Not bFromExportTab, additionalFields, Settings.DBProps.ExportBuchungenNegieren.Value)

                            ' The receipt uses the first report of the export category with
                            ' mTransactions as its data. It is written as a PDF with the export
                            ' file's name and a .pdf extension.
                            If chkCreateExportReceipt.Checked Then
                                Dim Reports = GetReportsFromCategory(DataBlock, enReportCategory.enRC_TransactionsExport)
                                If Reports.Count >= 1 Then
                                    Dim objReportPrintJob = New clPrintJob(DataBlock, Reports(0).Identifier) With {.ExternalDataSource = mTransactions,
                                                                                                                   .Output = "Datei: PDF Export",
                                                                 .ExportFileName = IO.Path.ChangeExtension(strFileName, "pdf")}
                                    objReportPrintJob.LoadAndRunReport(False)
                                    objReportPrintJob.PrintReport(False)
                                Else
                                    ShowError(_T("Der Begleitzettel konnte nicht erstellt werden. Es wurde kein Bericht der Kategorie ""Begleitzettel Buchhaltungsexport"" gefunden. Sie können diesen Bericht ""Begleitzettel Buchhaltungsexport"" im Dialog ""neuen Bericht erstellen"" mit dem Reiter ""mimevel Vorlagen"" herunterladen.", Nothing))
                                End If
                            End If

                        End Using
                    End Using
                Catch ex As Exception
                    DataBlock.ExecLayer.RollbackTransIfTransRunning()
                    ShowError(New mimevel.common.Exceptions.MimevelException(_T("Der Export-Vorgang ist fehlgeschlagen:", Nothing) & vbCrLf & ex.Message), Nothing, True)
                Finally
                    objLockAction.ReleaseAction()
                    Requery()
                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the fixed column list for the chosen style plus the extra fields, and maps each
    ''' account number to a transaction type per fund owner. It then fills one or two rows per
    ''' transaction, writes the file by its extension, raises the after-export event and opens the
    ''' file unless a handler prevents it.
    ''' </summary>
    Private Sub ExportRows(oProgress As clProgressCallback, strFileName As String, style As enFileStyle, testMode As Boolean, fields() As String, bExportNegiert As Boolean)
        Dim csvImport As New clCSVImport() With {
            .Delimiter = Settings.DBProps.CSvOutputDelimiter.Value,
            .DecimalPoint = Settings.DBProps.CSvOutputDecimalPoint.Value,
            .Quote = Settings.DBProps.CSvOutputQuote.Value
        }

        Dim colNames As New List(Of String)

        Select Case style
            Case enFileStyle.enSingleLine
                colNames.AddRange(New String() {"60809", "60800", "60661", "60008", "60004", "60003", "60808", "60620", "60006",
                                                "ExportKonto",
                                                "ExportGegenKonto",
                                                "60815", "60811",
                                                "60364",
                                                "60812", "60813",
                                                "60818"})
            Case enFileStyle.enDoubleLine
                colNames.AddRange(New String() {"60809", "60800", "60661", "60004", "60003", "60808", "60620", "60006",
                                                "ExportKonto",
                                                "60815", "60811",
                                                "60364",
                                                "60812", "60813",
                                                "60818"})

        End Select

        ' Extra fields go after the fixed columns. The row loops append their values in the same
        ' order, so each row has as many values as there are columns.
        colNames.AddRange(fields)

        Dim columns As New List(Of DataColumn)

        For i As Integer = 0 To colNames.Count - 1

            Dim fieldName As String = colNames(i)
            Dim columnType As Type = Nothing

            ' Ids found in FieldMap get their friendly name and a type from their field type.
            ' Pseudo columns such as ExportKonto, and any unknown extra field, keep their raw name
            ' and become strings.
            If FieldMap.ContainsKey(colNames(i)) Then
                fieldName = FieldMap(colNames(i)).FriendlyName
                Select Case FieldMap(colNames(i)).FieldType
                    Case mdFieldmap.enFieldType.enDate
                        columnType = GetType(Date)
                    Case mdFieldmap.enFieldType.enBool
                        columnType = GetType(Boolean)
                    Case mdFieldmap.enFieldType.enFloat
                        columnType = GetType(Double)
                    Case mdFieldmap.enFieldType.enInt, mdFieldmap.enFieldType.enAutoCounterInt
                        columnType = GetType(Integer)
                    Case mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enAutoCounterXP, mdFieldmap.enFieldType.enMemo
                        columnType = GetType(String)
                    Case Else
                        'nop
                        columnType = GetType(String)
                End Select
            Else
                'Set up columnType for pseudo columns
                columnType = GetType(String)
            End If

            Dim col As New DataColumn(fieldName, columnType)

            col.Caption = fieldName

            columns.Add(col)

        Next

        ' Maps fund owner to account number to transaction type, registering both the account and
        ' the contra account of each type. The first type seen for a number wins. For example,
        ' types T1 (1200/8400) then T2 (1200/8500) give 1200 and 8400 to T1 and 8500 to T2.
        Dim mapAccountTypes As New Dictionary(Of String, Dictionary(Of Integer, clFondsTransactionType))

        If Not Fonds Is Nothing Then
            Fonds.ForEach(Sub(f)

                              If Not f Is Nothing Then

                                  Dim Key As String = f.Owner
                                  Dim AccountNo As Integer
                                  Dim ContraAccountNo As Integer

                                  If Not f.FondsTransactionTypeSet Is Nothing AndAlso f.FondsTransactionTypeSet.TransactionTypeCount > 0 Then
                                      If Not mapAccountTypes.ContainsKey(Key) Then
                                          mapAccountTypes.Add(Key, New Dictionary(Of Integer, clFondsTransactionType))
                                      End If
                                      For Each et As clFondsTransactionType In f.FondsTransactionTypeSet.Transactiontypes
                                          AccountNo = CInt(et.Account)
                                          ContraAccountNo = CInt(et.Contraaccount)
                                          If Not mapAccountTypes(Key).ContainsKey(AccountNo) Then
                                              mapAccountTypes(Key).Add(AccountNo, et)
                                          End If
                                          If Not mapAccountTypes(Key).ContainsKey(ContraAccountNo) Then
                                              mapAccountTypes(Key).Add(ContraAccountNo, et)
                                          End If
                                      Next
                                  End If

                              End If

                          End Sub)
        End If

        Dim rows As New List(Of Object())

        oProgress.Message = _T("Buchungen exportieren", Nothing)

        For Each trans As clFondsTransaction_new In mTransactions
            Dim fTransValue As Decimal = If(bExportNegiert, Decimal.Negate(trans.Value.Value), trans.Value.Value)
            Dim sTransactionDescription As String = If(testMode, trans.Description & " (" & _T("vorläufig", Nothing) & ")", trans.Description)

            ' The type found is stored on the transaction itself. GetAdditionalField uses it
            ' below, with AccountType for the account row and ContraAccountType for the contra
            ' row.
            If trans.Account.HasValue AndAlso mapAccountTypes.ContainsKey(trans.Owner) Then
                If mapAccountTypes(trans.Owner).ContainsKey(trans.Account.Value) Then
                    trans.AccountType = mapAccountTypes(trans.Owner)(trans.Account.Value)
                End If
            End If
            If trans.ContraAccount.HasValue AndAlso mapAccountTypes.ContainsKey(trans.Owner) Then
                If mapAccountTypes(trans.Owner).ContainsKey(trans.ContraAccount.Value) Then
                    trans.ContraAccountType = mapAccountTypes(trans.Owner)(trans.ContraAccount.Value)
                End If
            End If
            Select Case style
                Case enFileStyle.enSingleLine
                    Dim vals As New List(Of Object)
                    ' The values match the enSingleLine column list one for one, so changing one
                    ' list means changing the other in the same position.
                    vals.AddRange(New Object() {trans.Index, trans.DocumentDate, trans.Account, trans.ContraAccount, fTransValue, sTransactionDescription,
                                                trans.DocumentNo,
                                                trans.VertragsNr,
                                                trans.Transaction,
                                                trans.ExportAccount,
                                                trans.ExportContraAccount,
                                                trans.IsForeignValue, trans.ForeignValue, trans.ForeignCurrency, trans.ForeignRate, trans.ForeignTrade, trans.ForeignSource})
                    For Each f As String In fields
                        vals.Add(trans.GetAdditionalField(trans.AccountType, f))
                    Next
                    rows.Add(vals.ToArray)
                Case enFileStyle.enDoubleLine
                    Dim valsLine1 As New List(Of Object), valsLine2 As New List(Of Object)
                    ' The first row carries the account, the amount and ExportAccount. The second
                    ' carries the contra account, the negated amount and ExportContraAccount. With
                    ' an amount of 100 the rows get 100 and -100, and with negation turned on they
                    ' get -100 and 100.
                    valsLine1.AddRange(New Object() {trans.Index, trans.DocumentDate, trans.Account, fTransValue, sTransactionDescription,
                                                     trans.DocumentNo,
                                                     trans.VertragsNr,
                                                     trans.Transaction,
                                                     trans.ExportAccount,
                                                     trans.IsForeignValue, trans.ForeignValue, trans.ForeignCurrency, trans.ForeignRate, trans.ForeignTrade, trans.ForeignSource})
                    valsLine2.AddRange(New Object() {trans.Index, trans.DocumentDate, trans.ContraAccount, Decimal.Negate(fTransValue), sTransactionDescription,
                                                     trans.DocumentNo,
                                                     trans.VertragsNr,
                                                     trans.Transaction,
                                                     trans.ExportContraAccount,
                                                     trans.IsForeignValue, trans.ForeignValue, trans.ForeignCurrency, trans.ForeignRate, trans.ForeignTrade, trans.ForeignSource})
                    For Each f As String In fields
                        valsLine1.Add(trans.GetAdditionalField(trans.AccountType, f))
                        valsLine2.Add(trans.GetAdditionalField(trans.ContraAccountType, f))
                    Next
                    rows.Add(valsLine1.ToArray)
                    rows.Add(valsLine2.ToArray)
            End Select
            oProgress.Increment(1, Nothing)

            If oProgress.UserTerminated Then
                ' Cancelling here returns before the file is written, the event is raised or the
                ' file is opened.
                Exit Sub
            End If

        Next

        If strFileName.EndsWith("xlsx") Then
            csvImport.GetXlsxFromArrays(columns.ToArray, rows, strFileName)
        Else
            csvImport.GetCsvFromArrays(columns.ToArray, rows, strFileName)
        End If

        Dim args As New StapelBuchungAfterExportFileEventArgs()
        args.TestMode = testMode

        ' Handlers receive the file name and args. They may set PreventShellExecute to stop the
        ' file from being opened; TestMode tells them whether this was a test export.
        DataChangeEventMgr.eAgenturEvent(DataBlock,
                                         clDataChangeEventMgr.enAction.enStapelBuchungAfterExportFile,
                                         {strFileName, args})

        If Not args.PreventShellExecute Then
            ShellExecute("OPEN", strFileName, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' An empty valuta date is allowed. Otherwise the year must lie between 2000 and the current
    ''' year plus two. When foreign-currency fields are enabled and the trade date is empty, the
    ''' valuta date is copied into it.
    ''' </summary>
    Private Sub ctlValutaDate_LostFocus(sender As Object, e As EventArgs) Handles ctlValutaDate.LostFocus

        If mbAllowDataChecks AndAlso Not CurrentTrans Is Nothing Then
            Dim result As New clControlValidatorResult, nMaxYear As Integer

            nMaxYear = Now.Year + 2

            If ctlValutaDate.DateValue.HasValue AndAlso ctlValutaDate.DateValue.Value.Year < 2000 Then
                result.Message = _TF("Das Datum darf nicht vor dem {0:d} liegen.", New Date(630822816000000000))
                result.Result = clControlValidatorResult.enValidationResult.enError
            ElseIf ctlValutaDate.DateValue.HasValue AndAlso ctlValutaDate.DateValue.Value.Year > nMaxYear Then
                result.Message = _TF("Das Datum darf nicht nach dem {0:d} liegen.", New Date(nMaxYear, 12, 31))
                result.Result = clControlValidatorResult.enValidationResult.enError
            Else
                result.Result = clControlValidatorResult.enValidationResult.enOK
            End If

            valValutaDate.ValidationResult = result

            valValutaDate.Refresh()

            If groupForeignCurrency.Enabled Then
                If Not ctlForeignTrade.DateValue.HasValue Then
                    ctlForeignTrade.DateValue = ctlValutaDate.DateValue
                End If
            End If

        End If

    End Sub


#End Region ' Buchungen exportieren


End Class
