' Stores scheduled jobs as rows holding a script module, XML parameters, a next-run time and an
' interval, and runs the ones that are due. A thread started by StartBackgroundWorker calls
' WorkDueJobs on a fresh data block and waits 31 seconds between passes. WorkDueJobs keeps taking
' the earliest due row from GetDueJob together with its session lock, calls Run, logs any result
' and releases the lock. Run hands the job to ExecuteBatchJob, which sends modules named by an
' enDefaultBatchJobType description to built-in handlers and runs any other module as a script.
' Afterwards, even when the job failed, Run records the result, rolls NextRun forward by Intervall
' and saves the row; the interval is a date offset from 1 January 1900, which
' FullDateStringToInterval and IntervalToFullDateString turn into readable text and back.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports eAgentur.eManagement
Imports mdPublicEnums
Imports mdToolsPrivate
Imports mimevelSharp


''' <summary>
''' Row object for one scheduled job; its properties map to row fields through FieldID, and its
''' shared members hold the scheduler, the built-in job handlers and the interval text conversion.
''' </summary>
Public Class clBatchJob
    Inherits clRowObjectsBase

    ''' <summary>
    ''' The Description texts matter, not the numbers: ExecuteBatchJob compares ScriptModule against
    ''' them to choose a built-in handler, and uses the same text as the section name when reading
    ''' XML parameters, so renaming a Description detaches existing job rows from their handler and
    ''' their parameters.
    ''' </summary>
    Public Enum enDefaultBatchJobType
        <Description("Synchronisation")>
        enSync = 1
        <Description("Berichtsversand")>
        enSendReport = 2
        <Description("Schnittstellenaufrufe_Triggern")>
        enWorkAPISpooler = 3
        <Description("Aktualisierung Meta-Daten Lokale Konfiguration")>
        enUpdateLocalConfigHashes = 4
        <Description("Aktualisierung Server Konfigurations-Meta-Daten")>
        enDownloadConfigHashes = 5
        <Description("Inkrementelles_Backup_erzeugen")>
        enExportDiffPatch = 6
        <Description("Inkrementelles_Backup_einspielen")>
        enImportDiffPatch = 7
        <Description("Upload_von_Konfigurationsmanagement_Aenderungen")>
        enCommitConfigChanges = 8
        <Description("Aktualisierung_von_Tickets")>
        enImportTicketUpdates = 9
        <Description("Benachrichtigung_zu_ungelesenen_Dokumenten")>
        enCreateEmailNotificationForNewPostBoxItems = 10
        <Description("Wechselkurse_abholen")>
        enFetchExchangeRates = 11
        <Description("Prozessuebergaenge_pruefen")>
        enCheckProcesses = 12
        <Description("Kampagne_ausfuehren")>
        enRunCampaign = 13
        <Description("Transparenzregister_Datei_Download")>
        enTranparencyregisterFileDownload = 14
        <Description("Bankrundruf")>
        enRunBankImport = 15
        <Description("Zahlungsverkehr_Abruf_Protokolldateien")>
        enImportBankProtocolls = 16
        <Description("Zahlungsverkehr_Abruf_Kontoauszuege")>
        enImportBankReceipts = 17
        <Description("Oeffentliche_Tabellen_aktualisieren")>
        enUpdatePublicTables = 18
        <Description("TokenSale_Backgroundworker")>
        enTokenSaleBackgroundWorker = 19
    End Enum

    ''' <summary>
    ''' Bits for the Flags field; Run and its rescheduling loop test onlyWeekly to skip runs on
    ''' Saturday and Sunday and to move the next run off those days.
    ''' </summary>
    Public Enum enBatchJobFlags
        <Description("Nicht am Wochenende")>
        onlyWeekly = 0
    End Enum


    ''' <summary>
    ''' Parameter names looked up in the job's XML Parameters by ExecuteBatchJob, and used as keys
    ''' in mColDefaultBatchJobParameters.
    ''' </summary>
    Public Const BatchJobParamSyncProfile As String = "SyncProfile"
    Public Const BatchJobParamReportID As String = "ReportID"
    Public Const BatchJobParamEMailRecipients As String = "E-Mail-Recipients"
    Public Const BatchJobParamEMailCC As String = "E-Mail-CC"
    ''' <summary>
    ''' Values of this parameter and of BatchJobParamDiffPatchPWD that start with "$WSAES$" are
    ''' passed through clWebSettings.DecryptValue before use; other values are used as they stand.
    ''' </summary>
    Public Const BatchJobParamEMailZipPassword As String = "ZipPassword"
    Public Const BatchJobParamAPISpoolerAllowedAPIS As String = "AllowedAPIs"
    Public Const BatchJobParamDiffPatchPWD As String = "Passwort"
    Public Const BatchJobParamDiffPatchTargetSystemName As String = "Ziel-System"
    Public Const BatchJobParamDiffPatchFileName As String = "Dateiname"
    Public Const BatchJobParamDiffPatchExcludeTables As String = "ExcludeTables"
    Public Const BatchJobParamDiffPatchIncludeTables As String = "IncludeTables"
    Public Const BatchJobParamCommitConfigChangesBranchname As String = "Branchname"
    Public Const BatchJobParamPortalInboxNotificationReportID As String = "Benachrichtigungsbericht"
    Public Const BatchJobParamPortalInboxNotificationTargetTableID As String = "Ziel"
    Public Const BatchJobParamPortalInboxNotificationArchiveReport As String = "Archivieren"
    Public Const BatchJobParamCurrency As String = "Währung"
    Public Const BatchJobParamForeignCurrency As String = "Fremdwährung"
    Public Const BatchJobParamCheckProcess As String = "Prozess"
    Public Const BatchJobParamRunCampaign As String = "Kampagne"
    Public Const BatchJobParamRunBankImport As String = "Produkt"
    Public Const BatchJobParamRunBankProtocollImport As String = "Mandant"
    Public Const BatchJobParamRunBankReceiptImport As String = "Mandant"
    Public Const BatchJobParamCommonTable As String = "Tabellen"
    Public Const BatchJobParamEmailNotificationForNewPostBoxItemsForLockedLogins As String = "Auch-für-gesperrte-Logins"
    Public Const BatchJobParamEmailNotificationForNewPostBoxItemsForNotActivatedLogins As String = "Auch-für-nicht-aktivierte-Logins"
    Public Const BatchJobParamEmailNotificationForNewPostBoxItemsForAllDesiredShippingType As String = "Für-alle-Wunschversandarten"

    ''' <summary>
    ''' Table ID of this row type; the field IDs below all start with the same prefix.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "9D"
        End Get
    End Property

    ''' <summary>
    ''' Parameterless constructor with no body; no base row is passed in.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Wraps an existing row of the given data block, as GetDueJob does for each due row it
    ''' returns.
    ''' </summary>
    Public Sub New(DataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    ''' <summary>
    ''' Either one of the enDefaultBatchJobType descriptions, which selects a built-in handler, or
    ''' the module name passed to the script run.
    ''' </summary>
    <FieldID("9D800")>
    Public Property ScriptModule As String

    ''' <summary>
    ''' Only used when ScriptModule matches no built-in description; it is then passed with the
    ''' module to oVB.ExecuteScript.
    ''' </summary>
    <FieldID("9D801")>
    Public Property Script As String

    ''' <summary>
    ''' GetDueJob selects rows whose field 9D802 is at or before Now. Run moves it into the future
    ''' after each run, or clears it when there is no interval, so that the row stops being due.
    ''' </summary>
    <FieldID("9D802")>
    Public Property NextRun As DateTime?

    ''' <summary>
    ''' Not a point in time but an offset from baseTime (1 January 1900). For example 01.01.1900
    ''' 00:05:00 means every five minutes and 03.01.1900 12:00:00 means every two and a half days.
    ''' Exact 30.5, 92.5 and 365.25 days count as one calendar month, quarter or year.
    ''' </summary>
    <FieldID("9D803")>
    Public Property Intervall As DateTime?

    ''' <summary>
    ''' Set at the start of Run, before the job executes; several handlers read field 9D804 to limit
    ''' their work to data since the previous run.
    ''' </summary>
    <FieldID("9D804")>
    Public Property LastRun As DateTime?

    <FieldID("9D805")>
    Public Property LastRunEnd As DateTime?

    ''' <summary>
    ''' Raised by one on every call of Run, including weekend skips and failed runs.
    ''' </summary>
    <FieldID("9D806")>
    Public Property RunCounter As Integer

    ''' <summary>
    ''' GetDueJob only returns rows where field 9D807 is False.
    ''' </summary>
    <FieldID("9D807")>
    Public Property Disabled As Boolean

    ''' <summary>
    ''' XML text read through clXMLPropBag; text that does not start with "&lt;" and end with "&gt;"
    ''' after trimming is ignored, and each parameter then takes its default.
    ''' </summary>
    <FieldID("9D808")>
    Public Property Parameters As String

    ''' <summary>
    ''' Bit set of enBatchJobFlags; Nothing means no flags.
    ''' </summary>
    <FieldID("9D809")>
    Public Property Flags As Integer?

    ''' <summary>
    ''' Session lock taken by GetDueJob; WorkDueJobs checks Success before running the job and calls
    ''' ReleaseAction after it.
    ''' </summary>
    Public Lock As clSessionInfo.clLockAction

    ''' <summary>
    ''' Result text of the last run; a run that ended in an exception stores the text with
    ''' cstrLastResultExceptionPrefix in front.
    ''' </summary>
    <FieldID("9D810")>
    Public Property LastRunResult As String

    ''' <summary>
    ''' Runs the job once and returns its result text, empty when the job reported nothing.
    ''' Exceptions are caught, so callers only see the text. The Finally block always reschedules,
    ''' saves the row and removes the user action suffix, so a failing job is not picked up again
    ''' until its next interval.
    ''' </summary>
    Public Function Run() As String
        Dim strResult = ""
        ' LastRun is set before the job executes, so it holds the start time even when the job
        ' throws.
        LastRun = Now()
        Me.RunCounter += 1

        Try
            ' Makes sure the data block's current row for this table is this job, so that the
            ' handlers reading the job's own fields through oVB.GetDataBlock see this row.
            If Not DataBlock.Rows.ContainsKey(xtbl.BJ.Table) OrElse Not DataBlock.Rows(xtbl.BJ.Table).Equals(Me.Identifier) Then
                DataBlock.GetRow(Identifier, False, False)
            End If

            ' Tags the user's actions with "entity:key" of this job while it runs; the Finally
            ' block removes the same tag.
            SessionInfo.User.AddUserActionSuffix(xtbl.BJ.Table.Entity & ":" & Me.Key)

            ' Script and report context built on this job's data block; ExecuteBatchJob and every
            ' built-in handler work through it.
            Dim oVB As New clVBA(DataBlock, "clBatchJob.Run")

            ' On Saturday or Sunday a job with the onlyWeekly flag jumps straight to Skip: nothing
            ' executes, strResult stays empty, and LastRunEnd and the rescheduling still happen.
            If Me.Flags.HasValue AndAlso IsBitSet(Me.Flags.Value, enBatchJobFlags.onlyWeekly) Then
                If IsOneOf(CInt(Date.Today.DayOfWeek), New Integer() {DayOfWeek.Saturday, DayOfWeek.Sunday}) Then
                    'Wochenende.
                    'Wir machen den Job nur, wenn das Flag nicht gesetzt ist.
                    GoTo Skip
                End If
            End If

            ' Exceptions from the job end up in the Catch below, which skips LastRunEnd.
            strResult = ExecuteBatchJob(oVB, ScriptModule, Script, Parameters)
Skip:
            ' Only set on a normal end, so after an exception LastRunEnd still holds the end of an
            ' earlier successful run.
            LastRunEnd = Now()
            LastRunResult = strResult
        Catch ex As Exception
            ' The exception text is added after any partial result; the prefix lets readers of
            ' LastRunResult tell failed runs apart, while the returned string carries no prefix.
            If IsNotEmpty(strResult) Then
                strResult &= vbNewLine
            End If
            strResult &= ex.ToString
            LastRunResult = clBatchJob.cstrLastResultExceptionPrefix & strResult
        Finally
            ' A job without Intervall is a one-time job: NextRun is cleared below, and GetDueJob
            ' no longer finds it.
            If Me.Intervall IsNot Nothing Then
                Dim lngCounter As Integer = 0
                ' A job with an interval but no NextRun starts from now, rounded down to the full
                ' minute, before stepping forward.
                If Me.NextRun Is Nothing Then
                    Me.NextRun = Now()
                    ' Only the seconds are removed: 14:37:42.315 becomes 14:37:00.315, and the
                    ' milliseconds stay.
                    Me.NextRun = Me.NextRun.Value.AddSeconds(-Me.NextRun.Value.Second)
                End If

                'Wenn der BatchJob überfällig ist (NextRun in der Vergangenheit liegt), wird das Run-Datum
                'schrittweise hochgezählt. Sollte der BatchJob länger laufen, sind mehrere Tage nicht ausgeschlossen.
                'Der Zähler Soll verhindern, dass der BatchJob in einen Endlosloop fällt.
                While NextRun.Value < Now
                    'Primitive Ableitung des Intervalls. Annahme: Monate sind immer 30 Tage lang, Jahre sind immer 365 Tage lang.
                    Dim dtIntervall = CDate(Intervall)
                    ' The interval as a day count, e.g. 01.01.1900 00:05:00 gives 0.00347 days and
                    ' 31.01.1900 12:00:00 gives 30.5, the monthly value.
                    Dim dblTageIntervall = dtIntervall.Subtract(baseTime).TotalDays

                    'Neu hinzugekommen, da sonst eine falsche zu berechnende nächste Ausführungszeit erzeugt wurde.
                    'Beispiel: Abfrage "Check Zahlungsläufe und Wiedervorlagen" wurde zurückgedatiert und Folgeausführungen zugelassen.
                    'Last run 29.11.2021, Intervall 00:05 -> Folgeausführungen 29.11.2021 00:05th, 29.11.2021 00:10th, 29.11.2021 00:15, ...
                    'Nächster Ausführungstermin 1.12.2021 - Abweichung von 3:56 h, da zu große Zeitverschiebung -> daher diese Abweichung abfangen
                    If dblTageIntervall = cdblTageProJahr Then
                        ' Exact year, quarter and month lengths are added as calendar units, so a
                        ' monthly job started on the 15th stays on the 15th instead of drifting by
                        ' 30.5-day steps.
                        NextRun = NextRun.Value.AddYears(1)
                    ElseIf dblTageIntervall = cdblTageProQuartal Then
                        NextRun = NextRun.Value.AddMonths(3)
                    ElseIf dblTageIntervall = cdblTageProMonat Then
                        NextRun = NextRun.Value.AddMonths(1)
                    Else
                        ' Any other interval is added field by field. For 03.01.1900 12:00:00 that
                        ' is 12 hours plus Day-1 = 2 days. Example: NextRun 10:00, now 10:17 and
                        ' interval 00:05 step through 10:05, 10:10 and 10:15 and stop at 10:20,
                        ' the first time past now.
                        NextRun = NextRun.Value.AddSeconds(dtIntervall.Second)
                        NextRun = NextRun.Value.AddMinutes(dtIntervall.Minute)
                        NextRun = NextRun.Value.AddHours(dtIntervall.Hour)
                        NextRun = NextRun.Value.AddDays(dtIntervall.Day - 1)
                        NextRun = NextRun.Value.AddMonths(dtIntervall.Month - 1)
                        NextRun = NextRun.Value.AddYears(dtIntervall.Year - 1900)
                    End If

                    ' With onlyWeekly set, a step that lands on a weekend is moved with ShiftDate
                    ' by 2 from Saturday and by 1 from Sunday. The loop condition then checks the
                    ' moved date again.
                    If NextRun IsNot Nothing AndAlso Me.Flags.HasValue AndAlso IsBitSet(Me.Flags.Value, enBatchJobFlags.onlyWeekly) Then
                        If IsOneOf(CInt(NextRun.Value.Date.DayOfWeek), New Integer() {DayOfWeek.Saturday, DayOfWeek.Sunday}) Then
                            'Wochenende.
                            'Wir machen den Job nur, wenn das Flag nicht gesetzt ist.
                            If NextRun.Value.Date.DayOfWeek = DayOfWeek.Saturday Then
                                NextRun = ShiftDate(NextRun.Value, 2)
                            ElseIf NextRun.Value.Date.DayOfWeek = DayOfWeek.Sunday Then
                                NextRun = ShiftDate(NextRun.Value, 1)
                            End If
                        End If

                    End If

                    ' With a zero interval (Intervall equal to baseTime) no step moves NextRun, so
                    ' this cap is what ends the loop; NextRun may then still lie in the past.
                    If Inc(lngCounter, 1) > 100000 Then Exit While 'Abbruch der Schleife bei mehr als 100000 Durchläufen, sonst Endlosschleife.
                End While
            Else
                ' A job with no interval gets no next run, so GetDueJob's NextRun condition no
                ' longer matches it.
                NextRun = Nothing
            End If

            ' Saves the run fields set above (LastRun, LastRunEnd, RunCounter, LastRunResult,
            ' NextRun) on every path, including after an exception.
            Save()
            SessionInfo.User.RemoveUserActionSuffix(xtbl.BJ.Table.Entity & ":" & Me.Key)
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Executes one job and returns its result text. A module matching an enDefaultBatchJobType
    ''' description runs the built-in handler, any other module runs as a script. Several handlers
    ''' return error text instead of throwing, while others let exceptions through to the caller;
    ''' Run catches them. Because it is shared and gets everything through oVB, it can also be
    ''' called without a clBatchJob instance.
    ''' </summary>
    Public Shared Function ExecuteBatchJob(oVB As clVBA, strScriptModule As String, strScript As String, Optional strParamter As String = Nothing) As String
        Dim strResult = ""
        Dim strKey As String = String.Empty

        Try

            ' Tags the user actions with the current job row's key unless Run already did; strKey
            ' stays empty when no tag was added here, and the Finally only removes the tag when
            ' strKey is set.
            If IsNotEmpty(oVB.GetDataBlock.Rows(xtbl.BJ.Table).Key) Then
                strKey = oVB.GetDataBlock.Rows(xtbl.BJ.Table).Key
                If Not SessionInfo.User.UserActionSuffix.Contains(xtbl.BJ.Table.Entity & ":" & strKey) Then
                    SessionInfo.User.AddUserActionSuffix(xtbl.BJ.Table.Entity & ":" & strKey)
                End If
            End If


            Dim oType As enDefaultBatchJobType
            ' Matching is by Description text, e.g. ScriptModule "Synchronisation" selects enSync;
            ' no match falls through to the script run in the Else branch.
            If GetEnumFromDescription(GetType(enDefaultBatchJobType), strScriptModule) IsNot Nothing Then
                oType = GetEnumFromDescription(GetType(enDefaultBatchJobType), strScriptModule)

                Dim oXMLParameterPropBag As clXMLPropBag = Nothing
                ' Parameters that do not look like XML give an empty property bag, so every
                ' GetXMLValue below returns its default: "Alle" for the sync profile, "false" for
                ' the flags, and empty text elsewhere.
                If IsNotEmpty(strParamter) AndAlso strParamter.Trim.StartsWith("<"c) AndAlso strParamter.Trim.EndsWith(">"c) Then
                    oXMLParameterPropBag = New clXMLPropBag(strParamter)
                Else
                    oXMLParameterPropBag = New clXMLPropBag()
                End If

                Select Case oType
                    Case enDefaultBatchJobType.enSync
                        ' Without a profile parameter the sync runs the profile named "Alle".
                        Dim strSyncProfile = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamSyncProfile, "Alle"))
                        strResult = clSyncSystem.DoProfileSync(oVB.GetDataBlock, strSyncProfile, Nothing, Settings.DBProps.UseSyncPeek.Value)
                    Case enDefaultBatchJobType.enSendReport

                        ' The report is read from its own row: field 90812 gives the export
                        ' format, 90801 the report type, 90806 the subject and 90805 the mail
                        ' text, which falls back to the report ID when empty.
                        Dim strReportID As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamReportID, ""))
                        If IsEmpty(strReportID) Then
                            ' Without a report ID, and below without recipients, the handler
                            ' returns early through _T and nothing is exported or mailed.
                            Return _T("", Nothing)
                        End If

                        Dim strEMailRecipients As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamEMailRecipients, ""))
                        Dim strEMailCC As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamEMailCC, ""))
                        If IsEmpty(strEMailRecipients) Then
                            Return _T("", Nothing)
                        Else
                            Dim strZipPassword As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamEMailZipPassword, ""))
                            ' Only a password carrying the "$WSAES$" prefix is decrypted; any
                            ' other value is used as plain text for the zip file.
                            If IsNotEmpty(strZipPassword) AndAlso strZipPassword.StartsWith("$WSAES$") Then
                                strZipPassword = clSettings.clWebSettings.DecryptValue(strScriptModule, BatchJobParamEMailZipPassword, BatchJobParamEMailZipPassword, strZipPassword)
                            End If


                            ' QueryRow is asked for the report row by ID; a report ID with no row
                            ' makes the field reads below fail, and that exception reaches Run's
                            ' Catch because this part lies outside the inner Try.
                            Dim oRow = oVB.GetDataBlock.QueryRow(New clRowIdentifier(strReportID, xtbl.RE.Table), False)
                            Dim eExportFormat As mdReport.enExportFormat = oRow.FieldData("90812", Nothing).Value
                            Dim eReportType As mdReport.enReportType = oRow.FieldData("90801", Nothing).Value
                            Dim strExportSuffix As String = clPrintJob.GetExportSuffix(eExportFormat, eReportType)


                            Dim strEMailSenderName As String = oRow.FieldData("90807", Nothing).ValueString

                            ' Temporary file name: temp path, report ID, a timestamp to the second
                            ' and the suffix for the format, e.g. ID_2024-01-31-08-15-00.pdf when
                            ' the suffix is pdf.
                            Dim strReportNameAndTargetFileName As String = Settings.DBProps.TempPath.FixedPathValue &
                                                                           strReportID & "_" & Date.Now().ToString("yyyy-MM-dd-HH-mm-ss") & "." & strExportSuffix
                            Dim strSubject As String = oRow.FieldData("90806", Nothing).ValueString
                            Dim strMailMessage As String = Coalesce(oRow.FieldData("90805", Nothing).ValueString, strReportID)
                            Try

                                ' ExportReport returns the path it really wrote, which replaces
                                ' the planned one; when no file exists there, no mail is sent and
                                ' the result stays empty.
                                strReportNameAndTargetFileName = oVB.ExportReport(strReportID, strReportNameAndTargetFileName, Nothing, Nothing)
                                    If clArchiveStorage.Exists(strReportNameAndTargetFileName) Then
                                        ' The zip file name replaces the export suffix with ".zip"
                                        ' in the same path.
                                        Dim zipFilename = Replace(strReportNameAndTargetFileName, "." & strExportSuffix, ".zip", StringComparison.InvariantCulture)
                                        Dim ReportList As New Dictionary(Of String, String)
                                        ' The dictionary maps the file on disk to the file name
                                        ' built here: a password-protected zip named after the
                                        ' report ID, or the report itself named after field 90807
                                        ' (or the report ID when empty) with the format name in
                                        ' lower case.
                                        If IsNotEmpty(strZipPassword) Then
                                            SimpleZip(zipFilename, strReportNameAndTargetFileName, False, strZipPassword)
                                            ReportList.Add(zipFilename, strReportID & Date.Now().ToString("yyyy-MM-dd-HH-mm-ss") & ".zip")
                                        Else
                                            ReportList.Add(strReportNameAndTargetFileName,
                                                           Coalesce(strEMailSenderName, strReportID) & "_" & Date.Now().ToString("yyyy-MM-dd-HH-mm-ss") & "." & eExportFormat.ToString().ToLower())
                                        End If

                                        ' The Using block disposes the mail after sending, before
                                        ' the files it refers to are deleted.
                                        Using oMail = CreateMail(strEMailRecipients, strEMailCC, strMailMessage, strSubject, Nothing, ReportList)

                                            SendMail(oMail, Nothing, Nothing, Nothing)

                                        End Using

                                        ' Deletes both the report and the zip, whichever exists,
                                        ' so repeated runs do not leave files in the temp path.
                                        TryKill(strReportNameAndTargetFileName, 5)
                                        TryKill(zipFilename, 5)
                                    End If

                            Catch ex As Exception
                                ' Export, zip and mail errors come back as the message text only,
                                ' without a stack trace.
                                Return ex.Message
                            End Try
                        End If

                    Case enDefaultBatchJobType.enWorkAPISpooler
                        Dim strAllowedAPIS As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamAPISpoolerAllowedAPIS, ""))
                        ' The spooler works on a clone of the data block with unique IDs. The
                        ' allowed APIs may be separated by commas, semicolons or spaces, and an
                        ' empty parameter passes Nothing instead of a list.
                        clInterfaceSpooler.WorkOpenAPICalls(oVB.GetDataBlock.Clone("", clDataBlock.enCloneFlags.UniqueIDs, False),
                                                            If(IsNotEmpty(strAllowedAPIS), strAllowedAPIS.Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries), Nothing))

                    Case enDefaultBatchJobType.enUpdateLocalConfigHashes
                        ' Both configuration-hash jobs run without parameters and with a new
                        ' progress callback.
                        UpdateConfigElementRecords(oVB.GetDataBlock, New clProgressCallback(1))

                    Case enDefaultBatchJobType.enDownloadConfigHashes
                        ImportGitHashes(oVB.GetDataBlock, New clProgressCallback(1), False)

                    Case enDefaultBatchJobType.enExportDiffPatch
                        Dim strTargetSystemName As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchTargetSystemName, ""))
                        Dim strDiffPatchFileName As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchFileName, ""))
                        Dim strDiffPatchFilePWD As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchPWD, ""))
                        If IsNotEmpty(strDiffPatchFilePWD) AndAlso strDiffPatchFilePWD.StartsWith("$WSAES$") Then
                            strDiffPatchFilePWD = clSettings.clWebSettings.DecryptValue(strScriptModule, BatchJobParamDiffPatchPWD, BatchJobParamDiffPatchPWD, strDiffPatchFilePWD)
                        End If
                        Dim strIncludeTables As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchIncludeTables, ""))
                        Dim strExcludeTables As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchExcludeTables, ""))

                        ' The table lists are split on commas and semicolons only, unlike the API
                        ' list above. The flag argument is True exactly when no password is set.
                        clBackupRestore.CreateDiffPatchForTestSystem(oVB.GetDataBlock, New clProgressCallback(1), strTargetSystemName, strDiffPatchFileName,
                                                                     IsEmpty(strDiffPatchFilePWD), strDiffPatchFilePWD,
                                                                     If(IsNotEmpty(strExcludeTables), strExcludeTables.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries), Nothing),
                                                                     If(IsNotEmpty(strIncludeTables), strIncludeTables.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries), Nothing))

                    Case enDefaultBatchJobType.enImportDiffPatch
                        Dim strDiffPatchFileName As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchFileName, ""))
                        Dim strDiffPatchFilePWD As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamDiffPatchPWD, ""))
                        If IsNotEmpty(strDiffPatchFilePWD) AndAlso strDiffPatchFilePWD.StartsWith("$WSAES$") Then
                            strDiffPatchFilePWD = clSettings.clWebSettings.DecryptValue(strScriptModule, BatchJobParamDiffPatchPWD, BatchJobParamDiffPatchPWD, strDiffPatchFilePWD)
                        End If

                        ' A missing patch file gives a message instead of an exception.
                        If File.Exists(strDiffPatchFileName) Then
                            clBackupRestore.ApplyDiffPatchForTestSystem(oVB.GetDataBlock, New clProgressCallback(1), strDiffPatchFileName, strDiffPatchFilePWD)
                        Else
                            Return _TF("Die Datei {0} existiert nicht", strDiffPatchFileName)
                        End If

                    Case enDefaultBatchJobType.enCommitConfigChanges
                        Dim strBranchname As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamCommitConfigChangesBranchname, ""))
                        Try

                            Dim dtLastBatchJobRun As DateTime? = Nothing
                            ' Passes field 9D804 of the current job row as the time of the last
                            ' run, or Nothing when the data block has no job row; any error comes
                            ' back as full exception text.
                            If oVB.GetDataBlock.Rows.ContainsKey(xtbl.BJ.Table) Then dtLastBatchJobRun = oVB.GetDataBlock.Rows(xtbl.BJ.Table).FieldData("9D804", Nothing).ValueDateNullable
                            CommitLocalConfigChanges(oVB.GetDataBlock, strBranchname, dtLastBatchJobRun)
                        Catch ex As Exception
                            Return ex.ToString
                        End Try

                    Case enDefaultBatchJobType.enImportTicketUpdates
                        clTicket.ImportTicketUpdates(oVB.GetDataBlock)

                    Case enDefaultBatchJobType.enCreateEmailNotificationForNewPostBoxItems
                        ' Documents since the job row's field 9D804 are reported; when that field
                        ' is empty, the start date is Today moved by ShiftDate with -2.
                        Dim dtSince = MakedateNullable(oVB.DOM("9D804", enDOMFunction.DOMFirst, "9D000," & oVB.GetDataBlock.Rows(xtbl.BJ.Table).Key, Nothing, True, Nothing), Nothing)
                        Dim dDadurchFirstRun = oVB.ShiftDate(Date.Today, -2)
                        If dtSince.HasValue Then
                            dDadurchFirstRun = dtSince.Value
                        End If
                        Dim strReportID As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamPortalInboxNotificationReportID, ""))
                        If IsEmpty(strReportID) Then
                            ' A missing report ID throws instead of returning text, so it ends up
                            ' in LastRunResult with the failure prefix.
                            Throw New clLocalizedException("Die Funktion kann nicht ausgeführt werden, da der Bericht ""Benachrichtigungsbericht"" nicht existiert.")
                        End If
                        Dim strTargetTable As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamPortalInboxNotificationTargetTableID, ""))
                        Dim bArchiveReports As Boolean = MakeBool(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamPortalInboxNotificationArchiveReport, "false"))
                        Dim bForLockedLogins As Boolean = MakeBool(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamEmailNotificationForNewPostBoxItemsForLockedLogins, "false"))
                        Dim bForNotActivtedLogins As Boolean = MakeBool(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamEmailNotificationForNewPostBoxItemsForNotActivatedLogins, "false"))
                        Dim bForAllDesiredShippingTypes As Boolean = MakeBool(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamEmailNotificationForNewPostBoxItemsForAllDesiredShippingType, "false"))
                        ' The handler returns the joined per-recipient errors, empty when every
                        ' notification succeeded.
                        strResult = SendNewPostBoxItemsNotifications(oVB, dDadurchFirstRun, strReportID, strTargetTable, bArchiveReports, bForLockedLogins, bForNotActivtedLogins, bForAllDesiredShippingTypes)
                    Case enDefaultBatchJobType.enFetchExchangeRates
                        Dim strCurrency As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamCurrency, ""))
                        Dim strFWCurrency As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamForeignCurrency, ""))
                        If IsEmpty(strCurrency) Then
                            Return _T("", Nothing)
                        End If
                        If IsEmpty(strFWCurrency) Then
                            Return _T("", Nothing)
                        End If
                        ' Rates are fetched for both directions of the currency pair; both
                        ' parameters must be set, or the handler returns early.
                        strResult = FetchExchangeRates(oVB, strCurrency, strFWCurrency)

                    Case enDefaultBatchJobType.enCheckProcesses
                        Dim strProcessId As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamCheckProcess, ""))
                        strResult = CheckProcess(oVB, strProcessId)

                    Case enDefaultBatchJobType.enRunCampaign
                        Dim strCampaignId As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamRunCampaign, ""))
                        strResult = RunCampaign(oVB, strCampaignId)
                    Case enDefaultBatchJobType.enTranparencyregisterFileDownload
                        Dim oService = New clTransparenzregisterService(oVB.GetDataBlock)
                        oService.DownloadAllRequestedFiles()
                    Case enDefaultBatchJobType.enRunBankImport
                        Dim strProductId As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamRunBankImport, ""))
                        strResult = RunBankImport(oVB, strProductId)
                    Case enDefaultBatchJobType.enImportBankProtocolls
                        Dim strProductId As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamRunBankProtocollImport, ""))
                        strResult = ImportBankProtocolls(oVB, strProductId)
                    Case enDefaultBatchJobType.enImportBankReceipts
                        Dim strProductId As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamRunBankReceiptImport, ""))
                        strResult = ImportBankReceipts(oVB, strProductId)
                    Case enDefaultBatchJobType.enUpdatePublicTables
                        Dim strTableID As String = MakeText(oXMLParameterPropBag.GetXMLValue(strScriptModule, BatchJobParamCommonTable, ""))
                        DownloadPublicDataFromMimevelServer(oVB.GetDataBlock, strTableID, Nothing)
                    Case enDefaultBatchJobType.enTokenSaleBackgroundWorker
                        ' The worker gets its own new data block; it runs for one minute while
                        ' this thread sleeps in one-second steps, and is then stopped in Finally
                        ' whether or not Start threw.
                        Dim OWorker As New clTokenSaleSpoolerWorker(clDataEngine.GetNewDataBlock("clBatchjob.TokenSaleBackgroundworker"), 3000)

                        Try
                            OWorker.Start()
                            Dim dtEnd = Date.Now.AddMinutes(1)
                            While Date.Now < dtEnd
                                System.Threading.Thread.Sleep(1000)
                            End While
                        Catch ex As Exception
                            strResult = "TokenSaleBackgroundWorker Fehler: " & ex.ToString()
                        Finally
                            OWorker.Stop()
                        End Try

                End Select
            Else
                ' Any module that is not a built-in description runs as a script, and its return
                ' value becomes the result text.
                strResult = MakeText(oVB.ExecuteScript(strScriptModule, strScript))
            End If
        Finally
            ' Removes only the tag added in this method; Returns inside the Select also pass
            ' through here.
            If IsNotEmpty(strKey) Then
                SessionInfo.User.RemoveUserActionSuffix(xtbl.BJ.Table.Entity & ":" & strKey)
            End If
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Returns the earliest due, enabled job and also stores it in oJob. Only the first row whose
    ''' lock succeeds is taken; with includeLockedJobs True the first due row is always taken, with
    ''' its failed lock left in Lock. Returns Nothing when no row is due or none can be locked.
    ''' </summary>
    Public Shared Function GetDueJob(DataBlock As clDataBlock, ByRef oJob As clBatchJob, Optional includeLockedJobs As Boolean = False) As clBatchJob
        oJob = Nothing
        Dim oQuery As New clSQLQueryNew(enSqlFlags.None)
        oQuery.From.Table = xtbl.BJ.Table
        oQuery.Fields.AddRange(xtbl.BJ.Table.Fields)
        ' Due means field 9D802 (NextRun) at or before Now and field 9D807 (Disabled) False; rows
        ' without a NextRun never match an at-or-before comparison.
        oQuery.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("9D802"), Now), enClause_Operator.Clause_EqualorLess)
        oQuery.Where.AddSimplePart(New clRowData.clFieldData(DataBlock.FieldMap.Item("9D807"), False), enClause_Operator.Clause_Equals)
        ' Sorted by NextRun, so the loop below looks at rows in the order of that field.
        oQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(DataBlock.FieldMap.Item("9D802"), True, False, clSQLQueryNew.clSortList.enSortNullBehaviour.enDefault))

        Dim oData = DataBlock.GetDataEngine.GetListNew(oQuery)

        If oData IsNot Nothing AndAlso oData.Rows.Count > 0 Then
            For Each oRow In oData.Rows
                ' One lock action per row, keyed by the row key, so two threads cannot run the
                ' same job at the same time.
                Dim oLockAction As clSessionInfo.clLockAction = SessionInfo.CreateLockAction(DataBlock.GetDataEngine(), clSessionInfo.enLockAction.enBatchJob, xtbl.BJ.Table.DefaultOwner(), oRow.Key)
                ' When the lock fails and locked jobs are not wanted, the loop moves on to the
                ' next due row.
                If oLockAction.LockAction(8) OrElse includeLockedJobs Then
                    oJob = New clBatchJob(DataBlock, oRow)
                    If Not oLockAction.Success Then
                        'Ist der BJ bereits durch eine anderen Thread gesperrt, verzögern wir einen zukünftigen Ausführungstermin
                        If oJob.Intervall.HasValue Then
                            ' For a job locked elsewhere, the lock call is repeated with the
                            ' interval length in hours, e.g. 5 for 01.01.1900 05:00:00.
                            oLockAction.LockAction(oJob.Intervall.Value.Subtract(#1/1/1900#).TotalHours)
                        End If
                    End If
                    ' Callers must check Lock.Success before running the job, as WorkDueJobs does.
                    oJob.Lock = oLockAction
                    Exit For
                End If
            Next

        End If

        Return oJob
    End Function

    ''' <summary>
    ''' Runs every due job, one after another, until none is left, and returns empty text. It stops
    ''' early with a message when the next due job is locked elsewhere, when a job returns any text,
    ''' or when an exception occurs.
    ''' </summary>
    Public Shared Function WorkDueJobs(DataBlock As clDataBlock) As String

        Dim strResult As String
        Dim oJob As clBatchJob = Nothing
        Try
            ' Each pass asks again for due jobs, and the job just run is no longer due because Run
            ' moved or cleared its NextRun.
            While GetDueJob(DataBlock, oJob, True) IsNot Nothing
                ' Since locked jobs are included, a job still running elsewhere is returned first
                ' and ends this call, even if other due jobs follow it.
                If Not oJob.Lock.Success Then
                    strResult = "Job " & oJob.Identifier.ToString & " läuft noch. Gestartet " & If(oJob.LastRun Is Nothing, "<unbekannt>", CDate(oJob.LastRun).ToLongTimeString) &
                                " Interval: " & If(oJob.Intervall Is Nothing, "<keines>", CDate(oJob.Intervall).ToLongTimeString)
                    GoTo ExitFunction
                End If
                'Job wird nach dem Lauf gelockt + ausgeführt. Freigabe bei Erfolg oder nach TimeOut.
                Dim strResultInner As String = oJob.Run()

                If Not String.IsNullOrEmpty(strResultInner) Then
                    LogError(NameOf(clBatchJob), NameOf(clBatchJob) & "." & NameOf(WorkDueJobs) & ": Job:" & oJob.Key, strResultInner)
                End If

                ' The lock is released after Run, whose Finally has already saved the new NextRun.
                oJob.Lock.ReleaseAction()
                ' Any text from a job, error or not, ends the loop and is returned with the job
                ' key in front.
                If Not String.IsNullOrEmpty(strResultInner) Then
                    strResult = NameOf(clBatchJob) & "." & NameOf(WorkDueJobs) & ": Job:" & oJob.Key & vbNewLine & strResultInner
                    GoTo ExitFunction
                End If

                ' Cleared so that an exception in the next GetDueJob logs "Nothing" instead of the
                ' previous job's key.
                oJob = Nothing
            End While
        Catch ex As Exception
            ' Exceptions from the query or the lock are logged and returned as text; Run catches
            ' its own.
            LogException(NameOf(clBatchJob), NameOf(clBatchJob) & "." & NameOf(WorkDueJobs) & ": Job:" & If(oJob IsNot Nothing, oJob.Key, "Nothing"), ex)
            strResult = ex.ToString
            GoTo ExitFunction
        End Try

        ' Reached only when no due job is left.
        strResult = String.Empty
ExitFunction:
        Return strResult

    End Function

    ''' <summary>
    ''' Starts the polling thread. Each pass opens a new data block, works all due jobs, disposes
    ''' it, then waits 31 seconds in one-second steps. Created with default settings, the thread is
    ''' a foreground thread, and StopBackgroundWorker is what ends it.
    ''' </summary>
    Public Shared Sub StartBackgroundWorker()
        mbRunning = True
        'Background Service, der kontrolliert, ob BatchJobs ausgeführt werden müssen

        moBackgroundWorker = New Thread(
            Sub()
                ' Wait in milliseconds after a SqlException, e.g. 10, 16, 25, 38, 58; it grows by
                ' half plus one until it reaches 10000.
                Dim lngRetryDelay As Integer = 10
                Do While mbRunning
                    Try
                        ' A new data block for each pass, so a pass never works on rows from an
                        ' earlier one.
                        Using DB = clDataEngine.GetNewDataBlock("clBatchjob.BackgroundWorker")

                            WorkDueJobs(DB)
                            DB.ExecLayer.Dispose()
                        End Using
                        ' Thirty-one one-second sleeps; once mbRunning is False the remaining
                        ' steps skip their sleep, so a stop takes effect within about one second.
                        For i = 0 To 30
                            If mbRunning Then
                                System.Threading.Thread.Sleep(1000)
                            End If
                        Next
                    Catch ex As Microsoft.Data.SqlClient.SqlException
                        ' A SqlException skips the 31-second wait and retries after the growing
                        ' delay instead.
                        If lngRetryDelay < 10000 Then lngRetryDelay = lngRetryDelay * 3 \ 2 + 1
                        Thread.Sleep(lngRetryDelay)

                    Catch ex As Exception
                        ' Any other exception is logged, and the next pass starts at once, without
                        ' a wait.
                        LogException(NameOf(clBatchJob), NameOf(clBatchJob) & "." & NameOf(WorkDueJobs), ex)
                    End Try
                Loop
            End Sub)

        moBackgroundWorker.Start()

    End Sub

    ''' <summary>
    ''' Asks the polling thread to end and blocks until it is neither running nor sleeping; this can
    ''' last until the current WorkDueJobs pass ends.
    ''' </summary>
    Public Shared Sub StopBackgroundWorker()
        If moBackgroundWorker IsNot Nothing Then
            Try
                mbRunning = False
                ' The thread only sees mbRunning between steps, so this loop waits for the pass or
                ' the sleep step in progress.
                While moBackgroundWorker.ThreadState = ThreadState.Running OrElse moBackgroundWorker.ThreadState = ThreadState.WaitSleepJoin
                    Thread.Sleep(10)
                End While
                moBackgroundWorker = Nothing
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Prefix Run puts in front of LastRunResult when a job threw.
    ''' </summary>
    Public Const cstrLastResultExceptionPrefix As String = "!!"

    ''' <summary>
    ''' Turns a stored interval date into readable text: exact year, quarter and month lengths give
    ''' "1 Jahr", "1 Quartal" or "1 Monat". Otherwise it gives whole days plus the rest as a time
    ''' span, e.g. 03.01.1900 01:00:00 becomes "2 Tage 01:00:00" and 01.01.1900 00:05:00 becomes
    ''' "00:05:00". Nothing gives Nothing, and text that cannot be parsed comes back unchanged.
    ''' </summary>
    Public Shared Function FullDateStringToInterval(fullDate As String) As String
        If fullDate Is Nothing Then
            Return Nothing
        End If
        Dim result As DateTime
        Dim strInterval As String = fullDate
        ' Parsing uses the current culture, the same one MakeFullDateString writes with, so both
        ' directions only match under one culture.
        If Not String.IsNullOrEmpty(fullDate) AndAlso Date.TryParse(fullDate, result) Then
            Dim oTimeSpan = result.Subtract(baseTime)
            strInterval = ""
            ' The exact comparisons match what IntervalToFullDateString writes for one month,
            ' quarter or year, e.g. 30 days 12 hours for a month.
            If oTimeSpan.TotalDays = cdblTageProJahr Then
                strInterval = "1 Jahr"
            ElseIf oTimeSpan.TotalDays = cdblTageProQuartal Then
                strInterval = "1 Quartal"
            ElseIf oTimeSpan.TotalDays = cdblTageProMonat Then
                strInterval = "1 Monat"
            Else
                ' Between one and two days the singular "Tag" is used, e.g. 1.5 days gives "1 Tag
                ' 12:00:00".
                If oTimeSpan.TotalDays >= 1 Then
                    Dim lngDayCount As Integer = CInt(Math.Floor(oTimeSpan.TotalDays))
                    strInterval = lngDayCount.ToString & If(oTimeSpan.TotalDays >= 2, " Tage ", " Tag ")
                    oTimeSpan = oTimeSpan.Subtract(New TimeSpan(lngDayCount, 0, 0, 0))
                End If
                ' What is left after removing whole days is under one day, so TimeSpan.ToString
                ' writes it as hh:mm:ss.
                strInterval &= oTimeSpan.ToString
            End If
            Return strInterval
        End If
        Return strInterval
    End Function

    ''' <summary>
    ''' Reverse of FullDateStringToInterval: parses text such as "2 Tage 01:00:00", "1 Monat", "3
    ''' Quartal" or "00:05:00" and returns baseTime plus that span as a date string. Empty text
    ''' gives Nothing.
    ''' </summary>
    Public Shared Function IntervalToFullDateString(ByVal intervallSpec As String) As String
        If String.IsNullOrEmpty(intervallSpec) Then
            Return Nothing
        End If
        ' After lower-casing, "tage" and "tag" both become "d", so "2 Tage 01:00:00" becomes "2 d
        ' 01:00:00"; "tage" goes first so "tag" does not leave a stray "e".
        intervallSpec = intervallSpec.Trim.ToLower.Replace("tage", "d").Replace("tag", "d")
        Dim lngDays As Integer = 0
        Dim strTime As String = intervallSpec

        ' The day count comes before "d"; the time part after it is kept only when longer than
        ' five characters, e.g. " 01:00:00", otherwise midnight is used. "2 d 01:00:00" thus gives
        ' 2 days and 1 hour.
        If intervallSpec.Contains("d") Then
            Dim aTeile = intervallSpec.Split("d"c, StringSplitOptions.None)
            lngDays = aTeile(0).Trim
            ' For text with no day, month, quarter or year marker, the whole text goes to
            ' TimeSpan.Parse, so "00:05:00" gives five minutes.
            If aTeile.Length = 2 AndAlso aTeile(1).Length > 5 Then
                strTime = aTeile(1)
            Else
                strTime = "00:00:00"
            End If
        ElseIf intervallSpec.Contains("m") OrElse intervallSpec.ContainsCI("Monat") Then
            ' One month or less, including a missing or unreadable count, returns 30 days 12
            ' hours, which equals cdblTageProMonat and so selects the calendar-month step in Run.
            Dim lngMonths As Integer = MakeInt(intervallSpec.Split({"m"c, "M"c})(0).Trim)
            If lngMonths <= 1 Then
                ' Quarter and year below follow the same pattern: 92 days 12 hours and 365 days 6
                ' hours match cdblTageProQuartal and cdblTageProJahr.
                Return MakeFullDateString(baseTime.Add(New TimeSpan(30, 12, 0, 0, 0)))
            End If
            ' More than one unit is stored as a plain day count from multiplying by the average
            ' length, so Run does not treat it as a calendar step.
            lngDays = cdblTageProMonat * lngMonths
            strTime = "00:00:00"
        ElseIf intervallSpec.Contains("q") OrElse intervallSpec.ContainsCI("Quartal") Then
            Dim lngQuarter As Integer = MakeInt(intervallSpec.Split({"q"c, "Q"c})(0).Trim)
            If lngQuarter <= 1 Then
                Return MakeFullDateString(baseTime.Add(New TimeSpan(92, 12, 0, 0, 0)))
            End If
            lngDays = cdblTageProQuartal * lngQuarter
            strTime = "00:00:00"
        ElseIf intervallSpec.Contains("y") OrElse intervallSpec.ContainsCI("Jahr") Then
            Dim lngYears As Integer = MakeInt(intervallSpec.Split({"y"c, "Y"c, "j"c, "J"c})(0).Trim)
            If lngYears <= 1 Then
                Return MakeFullDateString(baseTime.Add(New TimeSpan(365, 6, 0, 0, 0)))
            End If
            lngDays = cdblTageProJahr * lngYears
            strTime = "00:00:00"
        End If
        ' Throws for text TimeSpan cannot parse.
        Dim oTimeSpan As TimeSpan = TimeSpan.Parse(Trim(strTime))
        If lngDays > 0 Then
            oTimeSpan = oTimeSpan.Add(New TimeSpan(lngDays, 0, 0, 0))
        End If

        Return MakeFullDateString(baseTime.Add(oTimeSpan))
    End Function
    ''' <summary>
    ''' Current-culture short date plus long time, the format FullDateStringToInterval parses back.
    ''' </summary>
    Private Shared Function MakeFullDateString(oDateTime As DateTime) As String
        Return oDateTime.ToShortDateString & " " & oDateTime.ToLongTimeString
    End Function


    ''' <summary>
    ''' Average unit lengths in days; Run and FullDateStringToInterval compare interval day counts
    ''' against them exactly to recognise calendar intervals.
    ''' </summary>
    Const cdblTageProJahr As Double = 365.25
    Const cdblTageProQuartal As Double = 92.5
    Const cdblTageProMonat As Double = 30.5
    ''' <summary>
    ''' Polling flag for the background thread; StartBackgroundWorker sets it and
    ''' StopBackgroundWorker clears it.
    ''' </summary>
    Private Shared mbRunning As Boolean = True

    ''' <summary>
    ''' Zero point of every interval value; an interval is the time from here to the stored date.
    ''' </summary>
    Private Shared baseTime As DateTime = New DateTime(1900, 1, 1)
    Private Shared moBackgroundWorker As Thread
    ''' <summary>
    ''' Parameters each built-in job type offers, with a Boolean per parameter name. For
    ''' enSendReport the True entries are exactly the report ID and the recipients, the two values
    ''' without which ExecuteBatchJob returns early. Five job types have no entry.
    ''' </summary>
    Private Shared mColDefaultBatchJobParameters As New Dictionary(Of enDefaultBatchJobType, Dictionary(Of String, Boolean)) From {
        {enDefaultBatchJobType.enSync, New Dictionary(Of String, Boolean) From {{BatchJobParamSyncProfile, True}}},
        {enDefaultBatchJobType.enSendReport, New Dictionary(Of String, Boolean) From {{BatchJobParamReportID, True}, {BatchJobParamEMailRecipients, True}, {BatchJobParamEMailCC, False}, {BatchJobParamEMailZipPassword, False}}},
        {enDefaultBatchJobType.enWorkAPISpooler, New Dictionary(Of String, Boolean) From {{BatchJobParamAPISpoolerAllowedAPIS, False}}},
        {enDefaultBatchJobType.enImportDiffPatch, New Dictionary(Of String, Boolean) From {{BatchJobParamDiffPatchFileName, True}, {BatchJobParamDiffPatchPWD, False}}},
        {enDefaultBatchJobType.enExportDiffPatch, New Dictionary(Of String, Boolean) From {{BatchJobParamDiffPatchTargetSystemName, True}, {BatchJobParamDiffPatchFileName, True}, {BatchJobParamDiffPatchPWD, False}, {BatchJobParamDiffPatchExcludeTables, False}, {BatchJobParamDiffPatchIncludeTables, False}}},
        {enDefaultBatchJobType.enCommitConfigChanges, New Dictionary(Of String, Boolean) From {{BatchJobParamCommitConfigChangesBranchname, True}}},
        {enDefaultBatchJobType.enCreateEmailNotificationForNewPostBoxItems,
            New Dictionary(Of String, Boolean) From {{BatchJobParamPortalInboxNotificationReportID, True}, {BatchJobParamPortalInboxNotificationTargetTableID, True}, {BatchJobParamPortalInboxNotificationArchiveReport, True}, {BatchJobParamEmailNotificationForNewPostBoxItemsForLockedLogins, True}, {BatchJobParamEmailNotificationForNewPostBoxItemsForNotActivatedLogins, True}, {BatchJobParamEmailNotificationForNewPostBoxItemsForAllDesiredShippingType, True}}},
        {enDefaultBatchJobType.enFetchExchangeRates, New Dictionary(Of String, Boolean) From {{BatchJobParamCurrency, True}, {BatchJobParamForeignCurrency, True}}},
        {enDefaultBatchJobType.enCheckProcesses, New Dictionary(Of String, Boolean) From {{BatchJobParamCheckProcess, True}}},
        {enDefaultBatchJobType.enRunCampaign, New Dictionary(Of String, Boolean) From {{BatchJobParamRunCampaign, True}}},
        {enDefaultBatchJobType.enRunBankImport, New Dictionary(Of String, Boolean) From {{BatchJobParamRunBankImport, True}}},
        {enDefaultBatchJobType.enImportBankProtocolls, New Dictionary(Of String, Boolean) From {{BatchJobParamRunBankProtocollImport, True}}},
        {enDefaultBatchJobType.enImportBankReceipts, New Dictionary(Of String, Boolean) From {{BatchJobParamRunBankReceiptImport, True}}},
        {enDefaultBatchJobType.enUpdatePublicTables, New Dictionary(Of String, Boolean) From {{BatchJobParamCommonTable, False}}}
        }

    ''' <summary>
    ''' Item throws KeyNotFoundException for a job type without an entry in
    ''' mColDefaultBatchJobParameters, e.g. enTokenSaleBackgroundWorker.
    ''' </summary>
    Public Shared Function DefaultBatchJobParametersList(oBatchJobType As enDefaultBatchJobType) As Dictionary(Of String, Boolean)
        Return mColDefaultBatchJobParameters.Item(oBatchJobType)
    End Function


    ''' <summary>
    ''' True when some job with the export-patch description has a "Ziel-System" parameter equal to
    ''' strTargetSystemName. The comparison is case-sensitive, and strTargetSystemName must not be
    ''' Nothing since Equals is called on it.
    ''' </summary>
    Public Shared Function IsBackupExportTargetConfigured(oDataBlock As clDataBlock, strTargetSystemName As String) As Boolean
        Dim bRet As Boolean = False
        Dim oQuery As New clSQLQueryNew(xtbl.BJ.Table, enSqlFlags.None)
        Dim strDefaultBatchJobTypeDescripion = GetEnumDescription("clBatchJob.enDefaultBatchJobType", enDefaultBatchJobType.enExportDiffPatch)
        ' Matches jobs by the same Description text ExecuteBatchJob dispatches on.
        oQuery.Where.AddSimplePart(xtbl.BJ.ScriptModule, strDefaultBatchJobTypeDescripion)
        For Each row As clRowData In oQuery.GetRowDataList(oDataBlock)
            Dim strParameters = row.FieldData(xtbl.BJ.Parameters, Nothing).ValueString
            Dim oXMLParameterPropBag As clXMLPropBag = Nothing
            If IsNotEmpty(strParameters) AndAlso strParameters.Trim.StartsWith("<"c) AndAlso strParameters.Trim.EndsWith(">"c) Then
                oXMLParameterPropBag = New clXMLPropBag(strParameters)
            Else
                oXMLParameterPropBag = New clXMLPropBag()
            End If
            Dim strTargetSystemNameInBahtchJob = MakeText(oXMLParameterPropBag.GetXMLValue(strDefaultBatchJobTypeDescripion, BatchJobParamDiffPatchTargetSystemName, ""))
            ' Parameters are read the same way as in ExecuteBatchJob, so a job without XML
            ' parameters never matches.
            If strTargetSystemName.Equals(strTargetSystemNameInBahtchJob) Then
                bRet = True
                Exit For
            End If

        Next

        Return bRet

    End Function


#Region "Default BatchJobs"


    ''' <summary>
    ''' Prints the notification report for each target row of table "10" or "50" that has new inbox
    ''' entries since dSince, an e-mail address, the matching shipping type and at least one web
    ''' login. Setup problems return a message, while a missing report throws. Print errors are
    ''' collected per target and returned as one text.
    ''' </summary>
    Private Shared Function SendNewPostBoxItemsNotifications(oVB As clVBA, dSince As Date?, strReportID As String,
                                                             strTargetTable As String, bArchiveReports As Boolean, bForLockedLogins As Boolean,
                                                             bForNotActivedLogins As Boolean, bForAllDesiredShippingTypes As Boolean) As String
        ' Refused while the matching inbox setting is on, for table "10" and for table "50" each.
        If Settings.DBProps.SendEventsToCustomerPortalInbox.Value AndAlso "10".Equals(strTargetTable) Then
            Return "Einstellung SendEventsToCustomerPortalInbox darf nicht true sein."
        End If

        If Settings.DBProps.SendEventsToCarerPortalInbox.Value AndAlso "50".Equals(strTargetTable) Then
            Return "Einstellung SendEventsToCarerPortalInbox darf nicht true sein."
        End If

        If IsEmpty(strReportID) Then
            Return "Keine ReportID gesetzt"
        End If
        If IsEmpty(strTargetTable) Then
            Return "Ziel-Tabelle nicht gesetzt"
        End If
        ' Only tables "10" and "50" are supported; they are also the two cases handled in the
        ' result loop.
        If Not strTargetTable.IsAnyOf({"10", "50"}) Then
            Return "Ziel-Tabelle wird nicht unterstützt"
        End If

        If Not dSince.HasValue Then
            Return "Kein ""Von""-Datum für die Abfrage übergeben"
        End If

        With oVB.GetDataBlock
            ' Report existence is checked by name or ID before any query runs, and a missing
            ' report throws.
            If GetReportIdentifierFromNameOrID(oVB.GetDataBlock, strReportID) Is Nothing Then
                Throw New clLocalizedException("Der Bericht '{0}' existiert nicht!", {strReportID})
            End If
            Dim oLicense = GetLicenseData()
            Dim bXStackPortalExists As Boolean = False
            If oLicense IsNot Nothing Then
                Dim eEnvironment = oVB.Settings.DBProps.Environment
                Dim strEnvironment = eEnvironment.ToString.ToLower
                ' Only a licensed portal of the type compared here, in the current environment
                ' written in lower case, adds the extra date and LIKE filter below.
                For Each oPortal In oLicense.Portals
                    If oPortal.Type.Equals("xstack") AndAlso oPortal.Environment.Equals(strEnvironment) Then
                        bXStackPortalExists = True
                        Exit For
                    End If
                Next
            End If

            ' Inner query: distinct target key (7J803), table (7J805) and owner (7J999) of entries
            ' of the inbox item type for the target table whose field 7J806 is empty and whose
            ' fields 7J800 to 7J803 are set.
            Dim oQuery As New clSQLQueryNew(xtbl.EM.Table, enSqlFlags.None)
            oQuery.Distinct = True
            oQuery.Fields.AddRange({"7J803", "7J805", "7J999"})
            With oQuery.Where
                .AddSimplePart("7J810", clInboxItem.enRecipientItemType.enInbox)
                .AddSimplePart("7J805", strTargetTable)
                ' Clause_IS with Nothing gives an IS NULL test on field 7J806.
                .AddSimplePart("7J806", Nothing, enClause_Operator.Clause_IS)
                .Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7J803"))
                .Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7J800"))
                .Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7J802"))
                .Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7J801"))
            End With
            ' Clause_IS with Modifier_NOT gives IS NOT NULL; the group requires 7J901 to be set
            ' and after dSince, and 7J904 to contain "sync".
            If bXStackPortalExists Then
                Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                oFilter.AddSimplePart("7J901", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
                oFilter.AddSimplePart("7J901", dSince, enClause_Operator.Clause_GreaterThan)
                oFilter.AddSimplePart("7J904", "%sync%", enClause_Operator.Clause_LIKE)
                oQuery.Where.Parts.Add(oFilter)
            End If

            ' Together with the OR group below this keeps rows whose 7J812 lies after dSince and
            ' before now; the null branch of the OR group cannot match, as this group already
            ' requires 7J812 to be set.
            Dim oFilterProcessDate As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
            oFilterProcessDate.AddSimplePart("7J812", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
            oFilterProcessDate.AddSimplePart("7J812", dSince, enClause_Operator.Clause_GreaterThan)
            oQuery.Where.Parts.Add(oFilterProcessDate)

            Dim oFilterWiedervorlageDate As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_OR)
            oFilterWiedervorlageDate.AddSimplePart("7J812", Nothing, enClause_Operator.Clause_IS)
            oFilterWiedervorlageDate.AddSimplePart("7J812", Date.Now, enClause_Operator.Clause_LessThan)
            oQuery.Where.Parts.Add(oFilterWiedervorlageDate)

            Dim oTargetTableMap = TableMap.Item(strTargetTable)
            Dim oTargetTableField = New clRowData.clFieldData("7J805", strTargetTable)

            Dim sb As New StringBuilder
            sb.AppendLine("SELECT ")
            sb.AppendLine(FieldMap.Item("7J803").GetSQLWithAlias(True, "EM", enSqlFlags.None))
            sb.AppendLine(String.Format(", {0}", FieldMap.Item("7J805").GetSQLWithAlias(True, "EM", enSqlFlags.None)))
            ' Counts the matching rows of table "45" per target, which the loop uses as
            ' countWeblogins; targets without such rows still appear with a count of 0 because of
            ' the LEFT JOIN.
            sb.AppendLine(String.Format(", COUNT({0}) AS {1}", FieldMap.Item("45000").GetSQL, "countWeblogins"))
            sb.AppendLine(String.Format(", COALESCE({0}, '') AS {1}", FieldMap.Item("B0821").GetSQL, "privateMail"))
            sb.AppendLine(String.Format(", COALESCE({0}, '') AS {1}", FieldMap.Item("B0822").GetSQL, "businessMail"))
            sb.AppendLine(String.Format(", {0} AS {1}", FieldMap.Item("B0888").GetSQL, "versandart"))
            sb.AppendLine("FROM (")
            sb.AppendLine(oQuery.GetSQL)
            sb.AppendLine(") EM")
            ' The inner join keeps only entries whose key and owner exist in the target table,
            ' matched on the target table ID.
            sb.Append(String.Format("INNER JOIN {0} ON {1} = {2} AND ", oTargetTableMap.SQLTableName, oTargetTableMap.KeyField.GetSQL, FieldMap.Item("7J803").GetSQLWithAlias(True, "EM", enSqlFlags.None)))
            sb.Append(String.Format("{0} = {1} AND ", oTargetTableMap.OwnerField.GetSQL, FieldMap.Item("7J999").GetSQLWithAlias(True, "EM", enSqlFlags.None)))
            sb.AppendLine(String.Format("{0} = {1}", FieldMap.Item("7J805").GetSQLWithAlias(True, "EM", enSqlFlags.None), oTargetTableField.GetSQL("", "")))
            ' Rows of table "45" are joined on target key, owner and the target table ID held in
            ' field 45803.
            sb.Append(String.Format("LEFT OUTER JOIN {0} ON {1} = {2} AND ", TableMap.Item("45").SQLTableName, FieldMap.Item("45807").GetSQL, oTargetTableMap.KeyField.GetSQL))
            sb.Append(String.Format("{0} = {1} AND ", FieldMap.Item("45999").GetSQL, oTargetTableMap.OwnerField.GetSQL))
            sb.AppendLine(String.Format("{0} = {1}", FieldMap.Item("45803").GetSQL, oTargetTableField.GetSQL("", "")))

            ' These conditions go into the LEFT JOIN's ON clause, so they decide which rows of
            ' table "45" are counted, not which targets are returned.
            If bForLockedLogins = False Then
                sb.AppendLine(String.Format(" AND {0}", New clSQLQueryNew.clCondition("45808", False).GetSQL))
            End If
            If bForNotActivedLogins = False Then
                sb.AppendLine(String.Format(" AND {0}", New clSQLQueryNew.clCondition("45815", False).GetSQL))
            End If
            ' The "B0" row comes from the target table's field built as table ID plus "6B0", e.g.
            ' "106B0" for table "10". It supplies both mail addresses and the shipping type.
            sb.Append(String.Format("LEFT OUTER JOIN {0} On {1} = {2} And ", TableMap.Item("B0").SQLTableName,
                                    FieldMap.Item("B0000").GetSQL, FieldMap.Item(strTargetTable & "6B0").GetSQL))
            sb.AppendLine(String.Format("{0} = {1} ", FieldMap.Item("B0999").GetSQL, oTargetTableMap.OwnerField.GetSQL))
            sb.AppendLine("GROUP BY ")
            sb.AppendLine(FieldMap.Item("7J803").GetSQLWithAlias(True, "EM", enSqlFlags.None))
            sb.AppendLine(String.Format(", {0}", FieldMap.Item("7J805").GetSQLWithAlias(True, "EM", enSqlFlags.None)))
            sb.AppendLine(String.Format(", COALESCE({0}, '')", FieldMap.Item("B0821").GetSQL))
            sb.AppendLine(String.Format(", COALESCE({0}, '')", FieldMap.Item("B0822").GetSQL))
            sb.AppendLine(String.Format(", {0}", FieldMap.Item("B0888").GetSQL))

            Dim strErrorList As New List(Of String)
            ' Grouped by target, so each row holds one target with its login count, its mail
            ' addresses and its shipping type.
            For Each row As DataRow In .GetDataEngine().GetDataTableFromQuery(sb.ToString(), True, Nothing, -1).Rows
                ' Column 0 holds the key and column 1 the table ID, in the order of the SELECT
                ' above.
                Dim oIdentifier = New clRowIdentifier(MakeText(row.ItemArray(0)), TableMap.Item(MakeText(row.ItemArray(1))))
                Dim nVT_Versandart As Integer? = MakeIntNullable(row.Item("versandart"))
                Select Case oIdentifier.TableID
                    Case "10", "50"
                        ' A target is skipped with an info log only when both the private and the
                        ' business address are empty.
                        If IsEmpty(MakeText(row.Item("privateMail"))) Then
                            If IsEmpty(MakeText(row.Item("businessMail"))) Then
                                LogInfo(NameOf(clBatchJob) & "." & NameOf(SendNewPostBoxItemsNotifications), $"E-Mail-Versand übersprungen. E-Mail-Adresse fehlt für {If(oIdentifier.TableID = "10", "Kunde", "Vermittler")}: {oIdentifier.Key}", Nothing)
                                Continue For
                            End If
                        End If
                        ' Shipping type 2 is required unless bForAllDesiredShippingTypes is set;
                        ' targets without a shipping type only get mail in that case.
                        If (nVT_Versandart.HasValue AndAlso nVT_Versandart.Value = 2) OrElse bForAllDesiredShippingTypes Then
                            Try
                                Dim lngCountWeblogins = MakeInt(row.Item("countWeblogins"))
                                ' Without a counted login no report is printed, and no error is
                                ' recorded.
                                If lngCountWeblogins > 0 Then
                                    oVB.PrintReport(strReportID, "Datei: E-Mail Versand", bArchiveReports, oIdentifier.TableID, oIdentifier.Key, oIdentifier.Owner, False, "", True, Nothing)
                                End If
                            Catch ex As Exception
                                LogException("E-Mail Benachrichtung über neue Dokumente im Web", ex)
                                ' For the exception type checked here the inner exception's
                                ' message and stack are recorded, since they are more specific
                                ' than the outer ones.
                                If TypeOf ex Is mimevel.common.Exceptions.MimevelException AndAlso ex.InnerException IsNot Nothing Then
                                    strErrorList.Add("Target: " & oIdentifier.WebFullID & ": " & ex.InnerException.Message & vbCrLf & ex.InnerException.StackTrace)
                                Else
                                    strErrorList.Add("Target: " & oIdentifier.WebFullID & ": " & ex.Message & vbCrLf & ex.StackTrace)
                                End If
                            End Try
                        End If
                End Select
            Next
            ' Returns empty text when no print failed.
            Return String.Join(vbCrLf, strErrorList.ToArray)
        End With
    End Function

    ''' <summary>
    ''' Fetches today's rate for both directions of the currency pair; an error in either returns
    ''' its message, and a failure in the first call skips the second.
    ''' </summary>
    Private Shared Function FetchExchangeRates(oVB As clVBA, strCurrency As String, strFWCurrency As String) As String
        Try
            clExchangeRate.GetOrAddExchangeRateFromECB(oVB.GetDataBlock, Date.Today, strCurrency, strFWCurrency, 0)
            clExchangeRate.GetOrAddExchangeRateFromECB(oVB.GetDataBlock, Date.Today, strFWCurrency, strCurrency, 0)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Runs the process check only for an ID that exists; a missing ID or any error returns a
    ''' message, success returns empty text.
    ''' </summary>
    Private Shared Function CheckProcess(oVB As clVBA, strProcessId As String) As String
        Try
            If oVB.GetDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(strProcessId, xtbl.PZ.Table)) Then
                CheckProcesses(oVB.GetDataBlock, strProcessId, True, True)
            Else
                Return _TF("Der Prozess mit der ID {0} exisitiert nicht.", strProcessId)
            End If

        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function


    ''' <summary>
    ''' Runs the campaign only when the ID is set, exists, and its action is one of the five listed;
    ''' each other case returns a message.
    ''' </summary>
    Private Shared Function RunCampaign(oVB As clVBA, strCampaignId As String) As String
        Try
            If IsEmpty(strCampaignId) Then
                Return _TF("Es ist keine Kampagne ausgewählt.", strCampaignId)
            Else
                If oVB.GetDataBlock.GetDataEngine.CheckIDExists(New clRowIdentifier(strCampaignId, xtbl.KP.Table)) Then
                    Dim oCampaign = New clCampaign(oVB.GetDataBlock, strCampaignId)

                    ' Only these campaign actions may run from a job; any other action returns the
                    ' wrong-type message without running.
                    If oCampaign.Action.IsAnyOf({clCampaign.enCampaignAction.enSendSMS, clCampaign.enCampaignAction.enStartProcess, clCampaign.enCampaignAction.enExecuteScript,
                                                clCampaign.enCampaignAction.enAddContractsToKiStAMQuery, clCampaign.enCampaignAction.enCheckML}) Then
                        oCampaign.Run(Nothing)
                    Else
                        Return _TF("Die Kampagne mit der ID {0} hat einen falschen Kampagnentyp.", strCampaignId)
                    End If
                Else
                    Return _TF("Die Kampagne mit der ID {0} exisitiert nicht.", strCampaignId)
                End If
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' An empty product ID passes Nothing instead of a one-element list; errors return their
    ''' message.
    ''' </summary>
    Private Shared Function RunBankImport(oVB As clVBA, strProductId As String) As String
        Try
            clFinTSQuery.RunBankImport(oVB.GetDataBlock, Nothing, If(IsEmpty(strProductId), Nothing, {strProductId}))
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Downloads bank protocol files from a start date taken from the current job row's LastRun
    ''' field moved by ShiftDate with -5, or from Today moved by -30 on the first run. An empty
    ''' product ID passes Nothing.
    ''' </summary>
    Private Shared Function ImportBankProtocolls(oVB As clVBA, strProductId As String) As String
        Try

            ' Reads the data block's current job row, which Run has made sure is this job.
            Dim dDadurchTimeRange As Date? = oVB.GetDataBlock()(xtbl.BJ.LastRun).ValueDateNullable
            If dDadurchTimeRange.HasValue Then
                dDadurchTimeRange = oVB.ShiftDate(dDadurchTimeRange, -5)
            Else
                dDadurchTimeRange = oVB.ShiftDate(Date.Today, -30)
            End If


            clFinTSQuery.DownloadBankProtocolls(oVB.GetDataBlock, Nothing, If(IsEmpty(strProductId), Nothing, {strProductId}), dDadurchTimeRange)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Same date window and product handling as ImportBankProtocolls, used here for downloading
    ''' bank statements.
    ''' </summary>
    Private Shared Function ImportBankReceipts(oVB As clVBA, strProductId As String) As String
        Try

            Dim dDadurchTimeRange As Date? = oVB.GetDataBlock()(xtbl.BJ.LastRun).ValueDateNullable
            If dDadurchTimeRange.HasValue Then
                dDadurchTimeRange = oVB.ShiftDate(dDadurchTimeRange, -5)
            Else
                dDadurchTimeRange = oVB.ShiftDate(Date.Today, -30)
            End If


            clFinTSQuery.DownloadBankReceipts(oVB.GetDataBlock, Nothing, If(IsEmpty(strProductId), Nothing, {strProductId}), dDadurchTimeRange)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

#End Region
End Class
