' Decides how a print job's report is delivered and then delivers it. WorkerExportOrPrintReport
' first resolves an output specifier: a specific printer with color and duplex suffixes, the
' default, or a desired-shipping route. It then branches on the first segment of that specifier to
' e-letter spooling, collective print, shelving, direct print, e-mail, upload or file export.
' After that it handles carbon-copy recipients, portal upload, event logging and follow-up rules
' for archived reports. Output branches record a spool entry through AddSpoolerPrintEntry, which
' writes the spool key back into the archive event through UpdateEventSpoolerId. Shared job state
' such as Output, ExportFileName, ArchiveFileName, Archive and the letter-recipient list is
' changed by earlier steps and read by later ones, so the order of steps matters.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Text
Imports System.Xml.XPath
Imports eAgentur.Net.Tools
Imports mimevel.apiclient
Imports mimevel.common.Exceptions
Imports mimevel.common

Partial Public Class clPrintJob
  Inherits clManagedClassWithIdentifier


#Region "mehrere Mailempfänger"

#End Region


  ''' <summary>
  ''' Main output path of a print job. A Nothing oReportData falls back to Me.ReportData.
  ''' bProcessReportCCs decides whether CarbonCopy recipients get their own reports at the end; the
  ''' HTML mail branch clears it because it has already put them on the mail's CC list. Errors from
  ''' e-letter spooling, mail creation, mail sending and upload propagate to the caller, except
  ''' where mass-action settings let the method return early.
  ''' </summary>
  Friend Sub WorkerExportOrPrintReport(bProcessReportCCs As Boolean, oReportData As clReportData)

    mdTracer.Trace(NameOf(clPrintJob), NameOf(WorkerExportOrPrintReport) & ":" & Me.Output, "")

    If oReportData Is Nothing Then
      oReportData = Me.ReportData
    End If

    ' A specific printer replaces any Output already set, and its flags are appended as segments;
    ' printer "P1" with both flags becomes "P1;color;duplex".
    If IsFlagSet(oReportData.PrintFlags, enPrintFlags.UseSpecificPrinter) AndAlso
       Not String.IsNullOrEmpty(oReportData.SpecificPrinter) Then
      Me.Output = oReportData.SpecificPrinter
      If IsFlagSet(oReportData.PrintFlags, enPrintFlags.Color) Then
        Me.Output &= ";color"
      End If
      If IsFlagSet(oReportData.PrintFlags, enPrintFlags.Duplex) Then
        Me.Output &= ";duplex"
      End If
    End If

    ' The default specifier is used only when nothing is set, and it is stored back into Me.Output
    ' so later readers of the property see it too.
    If String.IsNullOrEmpty(Me.Output) Then
      Me.Output = GetDefaultOutputSpecifier(Me.Output)
    End If

    ' From here on only the local copy is rewritten; Me.Output keeps the job-level specifier.
    Dim strOutput As String = Me.Output

    If strOutput.StartsWith(WunschversandExport) Then
      ' The B0888 field of the recipient address gives the desired shipping type, falling back to
      ' DefaultDesiredShippingType when it is empty. The event handler may replace oArgs.Output
      ' with a concrete route; if the result no longer starts with WunschversandExport, the
      ' mapping block below is skipped.
      Dim oArgs As New mdBaseScripts.clGetWunschversandArgs(strOutput, RecipientAddress, RecipientAddress.GetFieldData("B0888", Nothing).ValueIntegerNullable.GetValueOrDefault(mdGlobals.Settings.DBProps.DefaultDesiredShippingType))
      mdGlobals.DataChangeEventMgr.eAgenturEvent(Me.DataBlock, clDataChangeEventMgr.enAction.enGetWunschversandRoute,
                                                      {Me, oArgs})
      strOutput = oArgs.Output
    End If

    ' ermitteln, ob je nach Empfänger eine PDF-Ausgabe zu erstellen ist (Vorbrief-Ausgabe)
    ' Aktiv nur bei Wunschversand "Drucker", bei Einzelberichtsdruck wurde die Ausgabe von der GUI explizit vorgegeben
    Dim oFirstOutputLetterRecipientInfo = (From x In Me.moLetterRecipientsList
                                           Where x.RecipientType = enLetterRecipientType.OriginalWithPreletter And
                                                 x.DistributionLocked = False
                                           Select x).FirstOrDefault

    ' -----------------------------------------------------------------------
    ' Falls Wunsch-Versand gewählt wurde, dann muss angpasst werden (die Art extrahieren, nur die anderen hier weiter verarbeiten)....
    ' wichtig: strOutput darf erst nach der Zieexport-Erzeugung geändert werden, weil sie die Daten dafür braucht (Methode kann während des Exports feuern).
    ' -----------------------------------------------------------------------
    Dim nDesiredShippingType = -1
    ' The letter recipient's B0888 value takes precedence over the main recipient's.
    ' nDesiredShippingType keeps the chosen type for the export-folder choice and for the
    ' cover-letter mail sent after the output branches.
    If strOutput.StartsWith(WunschversandExport) Then
      'Zielexport-Erzeugung
      If Me.LetterRecipientAddress IsNot Nothing Then
        nDesiredShippingType = Me.LetterRecipientAddress.GetFieldData("B0888", Nothing).ValueIntegerNullable.GetValueOrDefault(mdGlobals.Settings.DBProps.DefaultDesiredShippingType)
      Else
        nDesiredShippingType = Me.RecipientAddress.GetFieldData("B0888", Nothing).ValueIntegerNullable.GetValueOrDefault(mdGlobals.Settings.DBProps.DefaultDesiredShippingType)
      End If

      ' Maps the shipping type to a concrete specifier. For e-mail with HTML or MAIL export format
      ' the report itself is mailed, and the type is reset to -1 so no separate cover-letter mail
      ' is sent later.
      Select Case nDesiredShippingType
        Case enStandardDesiredShippingType.Post
          strOutput = GetWunschversandDruckerSpecFromOutput(strOutput, mdGlobals.Settings.DBProps.DesiredShippingTypePostalLetterPrinter)
        Case enStandardDesiredShippingType.EMail
          If oReportData.EServiceExportFormat.IsAnyOf({enExportFormat.HTML, enExportFormat.MAIL}) Then
            strOutput = EmailExport
            nDesiredShippingType = -1
          Else
            ' E-mailing a non-HTML result needs a cover-letter report, configured either on the
            ' report or in the settings; without one the job stops here.
            If String.IsNullOrEmpty(mdGlobals.Settings.DBProps.DesiredShippingTypeEMailReport.StringValue) AndAlso
               IsEmpty(ReportData.ArchivEMailCoverId) Then
              Throw New mimevel.common.Exceptions.MimevelException("Beim Druck mit Drucker Wunschversand muss im Bericht ein E-Mail Anschreiben-Bericht eingestellt, oder ein Bericht in den Einstellungen unter DesiredShippingTypeEMailReport hinterlegt sein")
            End If
            strOutput = ExportPrefix
          End If
        Case enStandardDesiredShippingType.Portal
          If mdGlobals.Settings.DBProps.EServiceUploadPrinter.Value Then
            strOutput = UploadExport
          Else
            strOutput = InboxMessage
          End If
        Case enStandardDesiredShippingType.Hauspost
          strOutput = GetWunschversandDruckerSpecFromOutput(strOutput, mdGlobals.Settings.DBProps.DesiredShippingTypeInternalLettersPrinter)
        Case enStandardDesiredShippingType.NurArchivieren
          strOutput = Aufbewahren
          ' Archive-only output sets AllowDistributionLockOverride on the job.
          Me.AllowDistributionLockOverride = True
        Case Else
          ' Unknown shipping types fall back to the postal letter printer setting, taken as the
          ' raw specifier.
          strOutput = mdGlobals.Settings.DBProps.DesiredShippingTypePostalLetterPrinter
      End Select
      ' Batch export into a per-type subfolder happens only in a mass action that has an export
      ' file name and directory and no original-with-preletter recipient.
      If mdTools.IsNotEmpty(ExportFileName) AndAlso mdTools.IsNotEmpty(DesiredShippingExportDirectory) AndAlso mdTools.IsNotEmpty(MassActionRunID) AndAlso oFirstOutputLetterRecipientInfo Is Nothing Then
        ' versand ist als Export gedacht, der Postkorb soll keine Daten als Brief-für-den-Stapel-download enthalten
        ' Ziel-Submit ordner bestimmen
        ' diese Funktion fügt den Exportordner dem gewünschten Ziel UID hinzu um eine Sortierung der Stapeldateien auf Platte vorzunehmen
        Dim strExportFolder As String = GetExportFolderForDesiredShippingType(nDesiredShippingType)
        Dim strExportFileName As String = ExportFileName
        Dim oExportFile As New clFileName(ExportFileName)
        ' Trimming the trailing separator avoids a doubled one; directory "D:\out\" with folder
        ' "X" gives "D:\out\X".
        Dim strTargetSubmitFolder As String = $"{DesiredShippingExportDirectory.TrimEnd(Path.DirectorySeparatorChar)}{Path.DirectorySeparatorChar}{strExportFolder}"
        ' If the folder cannot be ensured, the original export file name is restored and nothing
        ' is exported here.
        If CheckPath(strTargetSubmitFolder, True, Nothing) Then
          ExportFileName = $"{strTargetSubmitFolder}{Path.DirectorySeparatorChar}{oExportFile.FileName}.{oExportFile.Extension}"
          ' Bericht erstellen und exportieren, danach exportpfad final ziel setzen während der Versand-Queue-Auswertung
          DoExportForPrinting()
        Else
          ExportFileName = strExportFileName
        End If
      End If
    End If

    strOutput = FixOutputSpecifier(strOutput)

    ' Branching uses only the part before the first ";", so "X;color;duplex" is matched as "X".
    Dim strFirstOutputSpecifier As String = strOutput.Split(";")(0).TrimEnd

    ' Stays Nothing in the normal branch, so the CC loop at the end creates the PDF on first need
    ' and reuses it for every later CC recipient.
    Dim strLetterRecipientOriginalOutputFilePath As String = Nothing

    ' Without an original-with-preletter recipient the normal output runs; otherwise only that
    ' recipient's original output is produced.
    If oFirstOutputLetterRecipientInfo Is Nothing Then

      If strFirstOutputSpecifier.StartsWith(EBriefVersandDruck) Then

        ' E-letter spooling needs an archived report, otherwise it throws clEBriefException.
        If Not Me.ArchiveReport Then
          Throw New clEBriefException("Briefversand ist nur mit mit aktiver Archivierung möglich!")
        Else
          Dim strNewEBriefArchiveFilePath As String = Nothing

          Dim strPdfFilePath As String
          ' A PDF archive file is reused if it already exists in storage and exported to that path
          ' if not. Any other archive format gets a PDF exported next to it with the extension
          ' changed; ArchiveFileName itself stays unchanged.
          If (Me.ArchiveFileName).EndsWithCI(".pdf") Then
            strPdfFilePath = Me.ArchiveFileName
            If Not clArchiveStorage.Exists(Me.ArchiveFileName) Then
              strPdfFilePath = ExportReport(Me.Report, enExportFormat.PDF, strPdfFilePath, enExportIntention.Printing, "EBRIEF_")
            End If
          Else
            strNewEBriefArchiveFilePath = clArchiveStoragePath.ChangeExtension(Me.ArchiveFileName, "pdf")
            strPdfFilePath = ExportReport(Me.Report, enExportFormat.PDF, strNewEBriefArchiveFilePath, enExportIntention.Printing, "EBRIEF_")
          End If

          ' Without an archive the job's own identifier is the upload ID, otherwise the DMS
          ' barcode key is used.
          Dim sDocumentUploadid As String = If(Me.Archive Is Nothing, Me.Identifier.FullID, Me.DMSBarCodeKey)

          ' The flags default to none when there is no report data.
          Dim enEbriefprintflags As enPrintFlags = Nothing
          If Me.ReportData IsNot Nothing Then enEbriefprintflags = oReportData.PrintFlags

          Dim oPooledDataBlockLease As clDataBlockPool.Lease = Nothing
          Try
            Dim oRecipientAddress As clAddress = If(Me.LetterRecipientAddress, Me.RecipientAddress)
            ' Create a new spool entry after ensuring data is committed to database
            If Me.DataBlock.GetDataEngine.TransactionRunning Then
              oPooledDataBlockLease = clDataBlockPool.Acquire("clPrintJob clEBriefBase.Spooler.AddPdf") ' defensive Inserts aus Transaktionen heraus.
            End If
            Dim oEbriefSpoolEntry As clSpool = clEBriefBase.Spooler.AddPdf(If(oPooledDataBlockLease IsNot Nothing, oPooledDataBlockLease.DataBlock, Me.DataBlock), sDocumentUploadid, strPdfFilePath, oRecipientAddress, Me.ToXml, Me.Sender, Me.LetterReason, oReportData.EBriefBeilagen, oReportData.EBriefAdditionalConfig, enEbriefprintflags, Me.PublishDate)
            ' Update Event with Spool ID to match SFTP return file
            UpdateEventSpoolerId(oEbriefSpoolEntry)
            ' Dispatch upload if requested
            If (oReportData.PrintFlags And enPrintFlags.EBriefImmediateUploadAndCommit) <> 0 Then
              ' Upload and commit happen right away only when the EBriefImmediateUploadAndCommit
              ' flag is set; otherwise the entry stays in the spooler.
              clEBriefBase.Spooler.ImmediatelyUploadAndCommitEntry(oEbriefSpoolEntry)
            End If
          Finally
            If oPooledDataBlockLease IsNot Nothing Then
              oPooledDataBlockLease.Dispose()
            End If
          End Try

        End If

      ElseIf strFirstOutputSpecifier.Equals(Sammeldrucker) Then

        mdTracer.Trace(NameOf(clPrintJob), $"WorkerExportOrPrintReport @Drucker: *: Output =>{strOutput}", "")

        ' Adds any missing duplex and color segments from the report flags before exporting.
        strOutput = Me.AddPrinterOutputSpecifictions(strOutput, ReportData)

        ' Asks interactively for a letter reason only outside mass actions. The ShowInfo result is
        ' divided by 1000 and reduced by 1 to get the list index, so a result of 2000 selects
        ' oReasons(1).
        If IsEmpty(Me.LetterReason) AndAlso IsEmpty(Me.MassActionRunID) Then
          Dim oReasons = mdGlobals.LookupList.GetList("Ausfertigungsgrund", False, "")
          Me.LetterReason = oReasons(CInt(ShowInfo(Nothing, _T("Postkorb nicht gesetzt", Nothing), _T("In welchen Postkorb soll der Bericht beim Sammeldruck gelegt werden ?", Nothing), Nothing, Nothing, (From oEntry As clLookupList.clLookupEntry In oReasons Select oEntry.Caption).ToArray, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) / 1000) - 1).Key
        End If

        DoExportForPrinting()

        ' The collective print is only exported and spooled with status "101 collected"; nothing
        ' is printed here.
        AddSpoolerPrintEntry(strOutput, Nothing, "101 collected")

      ElseIf strFirstOutputSpecifier.Equals(Aufbewahren) Then

        mdTracer.Trace(NameOf(clPrintJob), $"WorkerExportOrPrintReport @Drucker: *: Output =>{strOutput}", "")

        strOutput = Me.AddPrinterOutputSpecifictions(strOutput, ReportData)

        DoExportForPrinting()

        ' Shelving exports and records "102 shelved" without printing.
        AddSpoolerPrintEntry(strOutput, Nothing, "102 shelved")

        If ShowFile Then
          ' this is the best place to open the exported file
          Dim oStorageProvider As IArchiveStorageProvider = clArchiveStorage.GetArchiveStorageProvider(Me.ExportFileName)
          ' A real file system path is opened directly. Other storage providers expose the file as
          ' a Windows path that is valid only inside the Using block.
          If oStorageProvider.IsRealFilesystem Then
            mdTools.ShowFile(Me.ExportFileName)
          Else
            Using avoid = oStorageProvider.AccessAsWindowsFile(ExportFileName, Archive.PrimaryFile.Identifier)
              mdTools.ShellExecute("OPEN", avoid.Path, Nothing)
            End Using
          End If
        End If

      ElseIf strFirstOutputSpecifier.StartsWith(PrinterPrefix.TrimEnd) Then

        'hier nicht Me.Output sondern strOutput verwenden
        ' weil Wunschversand-Ausgabe im Hauptdrucker soll auch bei Mehrfachempfängerberichten verarbeitet werden.
        mdTracer.Trace(NameOf(clPrintJob), $"WorkerExportOrPrintReport @Drucker: *: Output =>{strOutput}", "")

        strOutput = Me.AddPrinterOutputSpecifictions(strOutput, ReportData)

        ' This branch prints directly using FirstPages and then records "901 finished".
        Me.Report.Print(strOutput, Me.FirstPages)

        AddSpoolerPrintEntry(strOutput, Nothing, "901 finished")

      ElseIf strFirstOutputSpecifier.Equals(EmailExport) OrElse strFirstOutputSpecifier.Equals(OutlookExport) Then

        Dim oMsgEmail As MailMessage = Nothing
        Try
          ' If building the mail fails, a warning and a "401 error" spool entry listing the To, Cc
          ' and Bcc recipients as XML are recorded. In a mass action with
          ' MassActionCreateEMailFromReportContinueOnError set, the method returns; otherwise the
          ' exception is rethrown.
          oMsgEmail = CreateEMailFromReport()
        Catch ex As Exception

          WarningMessage = _TF("Die E-Mail An: {0}, Kopie: {1}, BCC: {2} konnte nicht gesendet werden: {3}", EmailRecipientTO, EmailRecipientCC, EmailRecipientBCC, mdGlobals.GetExtendedErrorMessage(ex))

          Dim recipientInfo As String = $"<To>{MailRecipientToXml(Me.EmailRecipientTO)}</To><Cc>{MailRecipientToXml(Me.EmailRecipientCC)}</Cc><Bcc>{MailRecipientToXml(Me.EmailRecipientBCC)}</Bcc>"
          AddSpoolerPrintEntry(strOutput, $"<RecipientInfo><Error>{mdDeEncode.Encode(mdGlobals.GetExtendedErrorMessage(ex))}</Error><EMail>{recipientInfo}</EMail></RecipientInfo>", "401 error")

          If IsNotEmpty(Me.MassActionRunID) AndAlso Settings.DBProps.MassActionCreateEMailFromReportContinueOnError.Value Then
            Return
          Else
            Throw
          End If
        End Try

        ' With no message the method ends without a spool entry and skips the CC, upload, logging
        ' and follow-up steps.
        If oMsgEmail Is Nothing Then Return

        ' Only HTML reports add CarbonCopy recipients to the mail's CC list; PDF mails keep one
        ' recipient. The choice of address depends on the main RecipientPerson's table: for table
        ' "10" the B0821 field is tried before EMail1, for other tables the order is reversed.
        ' Once the CCs are added, bProcessReportCCs is cleared so they are not processed again at
        ' the end.
        If TypeOf Me.Report Is clHTMLReport Then ' bei PDF-Anfügung nur einen Empfänger und bei HTML-Anfügung mehrere CC unterstützen
          For Each oRecipientItem In Me.moLetterRecipientsList
            If oRecipientItem.RecipientType = enLetterRecipientType.CarbonCopy AndAlso oRecipientItem.DistributionLocked = False Then
              Dim strEmailAddress = ""
              If RecipientPerson IsNot Nothing AndAlso RecipientPerson.TableID = "10" Then
                ' Privat, sonst Firma
                strEmailAddress = If(String.IsNullOrEmpty(oRecipientItem.RecipientAddress.GetFieldData("B0821", Nothing).ValueStringNullable), oRecipientItem.RecipientAddress.EMail1, oRecipientItem.RecipientAddress.GetFieldData("B0821", Nothing).ValueStringNullable)
              Else
                ' Firma, sonst Privat
                strEmailAddress = If(String.IsNullOrEmpty(oRecipientItem.RecipientAddress.EMail1), oRecipientItem.RecipientAddress.GetFieldData("B0821", Nothing).ValueStringNullable, oRecipientItem.RecipientAddress.EMail1)
              End If
              If IsNotEmpty(strEmailAddress) Then
                oMsgEmail.CC.Add(New MailAddress(strEmailAddress))
              Else
                ' A CC recipient without any address is logged and left out, and the mail is still
                ' sent.
                mdLogger.LogWarning("clPrintJob:SetCC", $"No Mail Found for CC-Recipient {RecipientAddress.Key} of Main Recipient {oRecipientItem.RecipientAddress.Key}", Nothing)
              End If
            End If
          Next
          ' CC wurden bei HTML-Mails schon dazu gefügt
          bProcessReportCCs = False
        End If

        ' try to send the mail
        If strFirstOutputSpecifier.Equals(EmailExport) Then

          ' Archive information is patched into the HTML before sending; the flag is True for
          ' sending and False for the OutlookExport branch below.
          PatchArchiveInformationIntoHtmlMail(oMsgEmail, True)

          ' Recipient JSON is taken before sending so that both the success entry and the error
          ' entry can store it.
          Dim recipientInfoJson = mdGlobals.SafeCall(Function()
                                                       Return oMsgEmail.GetRecipientInfoJson(True)
                                                     End Function)

          Try
            ' The send delay is SpooledMailSendDelay in seconds; a setting of 30 gives TimeSpan(0,
            ' 0, 30).
            mdEMail.SendMail(oMsgEmail, New TimeSpan(0, 0, Settings.DBProps.SpooledMailSendDelay.Value), Me, Nothing)

            AddSpoolerPrintEntry(strOutput, $"<RecipientInfo><EMail>{recipientInfoJson}</EMail></RecipientInfo>", "901 finished")

          Catch ex As Exception

            WarningMessage = _TF("Die E-Mail An: {0}, Kopie: {1}, BCC: {2} konnte nicht gesendet werden: {3}", EmailRecipientTO, EmailRecipientCC, EmailRecipientBCC, mdGlobals.GetExtendedErrorMessage(ex))

            AddSpoolerPrintEntry(strOutput, $"<RecipientInfo><Error>{mdDeEncode.Encode(mdGlobals.GetExtendedErrorMessage(ex))}</Error><EMail>{recipientInfoJson}</EMail></RecipientInfo>", "401 error")

            mdLogger.LogWarning(NameOf(clPrintJob) + " EMailExport send failed",
                                $"{ArchiveFileName} => {oMsgEmail.To.FirstOrDefault()?.ToString()}",
                                mdGlobals.GetExtendedErrorMessage(ex))

            ' With MassActionIgnoreSendEMailErrors set, a mass action returns after logging; the
            ' Finally block still runs first.
            If IsNotEmpty(MassActionRunID) AndAlso
               mdGlobals.Settings.DBProps.MassActionIgnoreSendEMailErrors.Value Then Return

            Throw

          Finally
            ' Runs on success and on failure. The mail is saved as EML into the archive only when
            ' archiving, BelegTyp is 0 and the export format is MAIL. Dispose comes last because
            ' SaveAsEML still reads the message.
            If Me.ArchiveReport = True AndAlso
               oReportData.BelegTyp = 0 AndAlso
               oReportData.EServiceExportFormat = enExportFormat.MAIL Then
              Me.ArchiveFileName = mdEMail.SaveAsEML(oMsgEmail, Me.ArchiveFileName)
              Me.Archive.PrimaryFile.File = MakeArchivePath(Me.ArchiveFileName)
              If IsEmpty(Me.Archive.PrimaryFile.Designation) Then
                Me.Archive.PrimaryFile.Designation = Me.ArchiveFileDesignation
              End If
              Me.Archive.Archive(Me.PublishDate)
            End If
            oMsgEmail.Dispose()
          End Try

        Else

          PatchArchiveInformationIntoHtmlMail(oMsgEmail, False)

          ' The OutlookExport branch opens the mail for the user instead of sending it and writes
          ' no spool entry.
          mdEMail.OpenMailInOutlook(oMsgEmail)
          oMsgEmail.Dispose()

        End If ' If strFirstOutputSpecifier.Equals(EmailExport) Then

      ElseIf strFirstOutputSpecifier.Equals(UploadExport) Then
        ' Only marks the upload; the actual upload happens after the branches, at the UploadFile
        ' check.
        Me.UploadFile = True
      ElseIf strFirstOutputSpecifier.StartsWith(ExportPrefix.TrimEnd) Then
        DoExportForPrinting()
        Dim strPrintJobOutputType As String = strOutput
        ' When the specifier is exactly the trimmed ExportPrefix and nDesiredShippingType is 1,
        ' the spool entry records EmailExport as its output type.
        If strOutput = ExportPrefix.TrimEnd AndAlso nDesiredShippingType = 1 Then
          strPrintJobOutputType = EmailExport
        End If
        AddSpoolerPrintEntry(strPrintJobOutputType, Nothing, "801 exported")
        mdTracer.Trace(NameOf(PrintReport), $"Open '{Me.ExportFileName}'", "")
        ' Exported files are opened only in interactive sessions and only when an export file name
        ' exists.
        If ShowFile AndAlso Environment.UserInteractive AndAlso IsNotEmpty(ExportFileName) Then
          ' this is the best place to open the exported file
          Dim oStorageProvider As IArchiveStorageProvider = clArchiveStorage.GetArchiveStorageProvider(Me.ExportFileName)
          If oStorageProvider.IsRealFilesystem Then
            mdTools.ShowFile(Me.ExportFileName)
          Else
            Using avoid = oStorageProvider.AccessAsWindowsFile(ExportFileName, Archive.PrimaryFile.Identifier)
              mdTools.ShellExecute("OPEN", avoid.Path, Nothing)
            End Using
          End If
        End If
      Else
        ' An unknown prefix shows an error without throwing, so logging and the follow-up steps
        ' still run.
        mdTools.ShowError(_TF("clPrintJob: Unbekanntes Prefix in strOutput: {0}", strOutput))
      End If

      ' E-mail desired shipping sends the result with a cover letter, and archives it as well when
      ' ArchiveDesiredShippingTypeEmailsToo is set.
      If nDesiredShippingType = enStandardDesiredShippingType.EMail Then
        Dim bArchiveAlso As Boolean = Me.ArchiveReport _
                          AndAlso Settings.DBProps.ArchiveDesiredShippingTypeEmailsToo.Value

        SendReportResultWithCoverLetterEMail(bArchiveAlso)

      End If


      If Me.UploadFile Then
        ' Upload needs a recipient person as its target, otherwise the job throws.
        If RecipientPerson Is Nothing Then
          Throw New ArgumentException("clPrintJob.RecipientPerson is nothing during eServiceUpload is true")
        End If
        DoUploadExport(New clRowIdentifier() {RecipientPerson})
      End If

      Try
        ' The recipient is passed only when archiving. Logging failures are traced and never abort
        ' the job.
        clDataChangeEvent_Logger.LogEvent(Me.DataBlock.ExecLayer, mdToolsPrivate.IIf(Me.ArchiveReport, Me.Recipient, Nothing), clDataChangeEventMgr.enChangeEventMessageType.Report, User.UserID, Nothing, GetXML, DateTime.MinValue, Nothing)
      Catch ex As Exception
        mdTracer.Trace($"clPrintReport.WorkerExportOrPrintReport: crash beim loggen {ex.ToString}", "", "")
      End Try


    Else ' es gibt Mehrempfängerndruck: nur Ausgabe im Identdrucker für Mehrempfängerberichte


      ' Preletter branch. The path is still Nothing here, so the letter recipient's original PDF
      ' is created now and reused by the CC loop below.
      Dim oLetterRecipient As clAddress = Me.LetterRecipientAddress

      If String.IsNullOrEmpty(strLetterRecipientOriginalOutputFilePath) Then
        strLetterRecipientOriginalOutputFilePath = GetOriginalReportResultAsPdfFile(oLetterRecipient)
      End If

      ' Only a row in ready status gets its CC report. The "801 exported" entry is written only
      ' when the archive has actually been archived.
      If oLetterRecipient.Row.Status = clRowData.enRowStatus.enReady Then
        If Me.Archive IsNot Nothing AndAlso Me.Archive.Archived Then
          AddSpoolerPrintEntry(PDFExport, Nothing, "801 exported")
        End If
        RunCCReport(oLetterRecipient, strLetterRecipientOriginalOutputFilePath, False)
      Else
        mdLogger.LogError(NameOf(clPrintJob) & ".WorkerExportOrPrintReport", "Die Original mit Vorbrief ging nicht", Nothing)
      End If

    End If


    ' Each unlocked CarbonCopy recipient gets its own report built from the same original PDF,
    ' created once on first need; CCWatermark is passed through per recipient.
    If bProcessReportCCs AndAlso Me.moLetterRecipientsList.Count > 0 Then

      For Each oLetterRecipientInfo In Me.moLetterRecipientsList
        If oLetterRecipientInfo.RecipientType = enLetterRecipientType.CarbonCopy AndAlso
                                      oLetterRecipientInfo.DistributionLocked = False Then
          If String.IsNullOrEmpty(strLetterRecipientOriginalOutputFilePath) Then
            strLetterRecipientOriginalOutputFilePath = GetOriginalReportResultAsPdfFile(oLetterRecipientInfo.RecipientAddress)
          End If

          RunCCReport(oLetterRecipientInfo.RecipientAddress, strLetterRecipientOriginalOutputFilePath, oLetterRecipientInfo.CCWatermark)
        End If
      Next

    End If

    ' Follow-up rules run only for jobs that archive and have an archive manager.
    If Me.Archive IsNot Nothing Then
      If Me.ArchiveReport = True Then

        ' The rule list for a report is cached under a per-report key; the factory runs the query
        ' only when no entry exists yet.
        Dim lstWiederVorlageListe = DataBlock.DataEngine.Cache.GetCacheEntryOrCreate(Of List(Of clWiederVorlageRegel))(
          $"wrrules_report_{oReportData.Key}",
          {"77"},
          Function()

            ' bestimme die WR-Regeln die im BE zugeordnet sind ohne eCase-Rule
            Dim oWRInfo As clWiederVorlageRegel = Nothing

            Dim oWRList As List(Of clWiederVorlageRegel) = Nothing

            Dim oSql As New clSQLStringBuilder(15)
            oSql.AppendLine("SELECT ")
            oSql.Column(clTableRegistry.WVR, "W00ID", True)
            oSql.Space(2).Column(clTableRegistry.WVR, "W0003").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0019").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0029").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0035").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0005").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0000").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0001").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "WR016").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "WR032").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "W0030").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "WR040").Raus
            oSql.Space(2).Column(clTableRegistry.WVR, "WR002").Raus

            oSql.AppendLine()
            oSql.From.Table(clTableRegistry.WVR)
            oSql.AppendLine()
            ' Rules are filtered by report key in WR000 and inner-joined to ASR on W00ID = W00IDS.
            ' The reader indices below follow the order of the selected columns.
            oSql.Where.Condition(clTableRegistry.WVR, "WR000", enValueType.enValue, oReportData.Key)
            oSql.Parentheses.EndParentheses()
            oSql.InnerJoin.Table(clTableRegistry.ASR).ON(clTableRegistry.WVR, "W00ID").IsEqual(clTableRegistry.ASR, "W00IDS")

            oWRList = DataBlock.DataEngine.Query(Of List(Of clWiederVorlageRegel))(oSql.ToString, arrParameters:=oSql.Parameters.ToArray,
                                               oRowFactoryFunction:=Function(oReader As IDataReader)
                                                                      oWRInfo = New clWiederVorlageRegel
                                                                      With oReader
                                                                        oWRInfo.ID = .GetString(0)
                                                                        oWRInfo.Description = .GetString(1)
                                                                        oWRInfo.Owner = .GetString(2)
                                                                        oWRInfo.Figure = .GetString(3)
                                                                        oWRInfo.AdditionalProcessData = .GetString(4)
                                                                        oWRInfo.Individual = .GetBoolean(5)
                                                                        oWRInfo.IsIntegrated = .GetBoolean(6)
                                                                        oWRInfo.OnlyImmediately = .GetBoolean(7)
                                                                        oWRInfo.EntryDateLimit = .GetInt32(8)
                                                                        oWRInfo.ProcessID = .GetString(9)
                                                                        oWRInfo.Reason = .GetString(10)
                                                                        oWRInfo.Target = .GetString(11)
                                                                        oWRInfo.RecordState = .GetString(12)
                                                                        oWRInfo.CaseType = .GetString(13)
                                                                      End With
                                                                      Return oWRInfo
                                                                    End Function)
            Return oWRList
          End Function)

        For Each oWRInfo In lstWiederVorlageListe

          ' A rule that lists allowed system characters is skipped when the current SystemChar is
          ' not among them.
          If IsNotEmpty(oWRInfo.AllowedSystemChars) AndAlso
             Not oWRInfo.AllowedSystemChars.Contains(Settings.DBProps.SystemChar.Value) Then
            Continue For
          End If

          ' A rule with a process ID starts a process; otherwise a rule with a case type files the
          ' document into a case.
          If IsNotEmpty(oWRInfo.ProcessID) Then
            Dim dictAdditionalData = New Dictionary(Of String, String)

            If IsNotEmpty(oWRInfo.AdditionalProcessData) Then
              Dim oEMailReport = TryCast(Report, IEmailReport)
              If oEMailReport IsNot Nothing Then
                ' AdditionalProcessData holds comma-separated "placeholder=name" pairs, where a
                ' bare placeholder is also its own name. For "A=B,C", the filled %[A]% is stored
                ' under B and the filled %[C]% under C. Empty results are skipped, and a repeated
                ' name makes Add throw.
                Dim pairs = oWRInfo.AdditionalProcessData.Split(",", StringSplitOptions.RemoveEmptyEntries)
                For Each pair In pairs
                  Dim items = pair.Split("="c)
                  Dim key = items(0)
                  Dim value = key
                  If items.Length > 1 Then value = items(1)
                  Dim formatedValue = oEMailReport.FillPlaceholders($"%[{key}]%")
                  If IsNotEmpty(formatedValue) Then
                    dictAdditionalData.Add(value, formatedValue)
                  End If
                Next
              Else
                mdLogger.LogError($"{NameOf(clPrintJob)}.{NameOf(clProcess.StartProcess)}",
                                  "WR_AdditionalData cannot be processed, Report does not implement IEmailReport", Nothing)
              End If
            End If

            ' The process is started for the archive's target and gets the archive identifier as
            ' its object.
            Dim oProcess As clProcess = clProcess.StartProcess(Me.DataBlock,
                                                               oWRInfo.ProcessID,
                                                               Me.Archive.Target,
                                                               Nothing,
                                                               {Me.Archive.Identifier},
                                                               Nothing,
                                                               Nothing,
                                                               oWRInfo.Reason,
                                                               "")

            ' Additional data is stored as JSON on the process's current step, and only when at
            ' least one value was filled.
            If dictAdditionalData.Count > 0 Then
              oProcess.CurrentStep.State.AdditionalData = Newtonsoft.Json.JsonConvert.SerializeObject(dictAdditionalData)
              oProcess.CurrentStep.State.Save(Me.DataBlock)
            End If

          ElseIf IsNotEmpty(oWRInfo.CaseType) Then
            Dim oCase As clCase = Nothing
            Dim oCaseType As New clCaseType(DataBlock, oWRInfo.CaseType)
            ' Dokument einem offenen Vorgang zum Ziel hinzufügen (falls der Vorgangstyp das zuläßt) 
            If oCaseType.TypeSettings.AddDocumentsToOpenCase AndAlso
               Me.Archive.Target IsNot Nothing Then
              ' An existing open case for the target is reused only if the case type allows adding
              ' documents; otherwise a new case is created.
              oCase = clCase.GetOpenCaseForTarget(DataBlock, Me.Archive.Target, oWRInfo.CaseType)
            End If
            If oCase Is Nothing Then oCase = New clCase(DataBlock)
            ' The error is only shown, and the case is still given this type and saved.
            If DataBlock.GetDataEngine.CheckUniqueID(New clRowIdentifier(oWRInfo.CaseType, xTbl.CY.Table)) Then
              ShowError(_TF("Die Vorgangsart mit der ID {0} existiert nicht", oWRInfo.CaseType))
            End If
            oCase.Type = oWRInfo.CaseType
            Dim oCaseTypeSettings = oCase.GetCaseType?.TypeSettings
            ' Caption text comes from the 7S800 field of the case type's record and is used to
            ' build default subjects.
            Dim strCaptionText As String = MakeText(DataBlock.GetDomFirst("7S800", New String()() {New String() {"7S000", oWRInfo.CaseType}}))
            ' Subject precedence is the existing subject, then the type's CaseSubject, then the
            ' caption followed by the target's caption or "Ziel unbekannt". The case target is set
            ' only in that last branch.
            If oCaseTypeSettings IsNot Nothing AndAlso
               IsNotEmpty(oCaseTypeSettings.CaseSubject) AndAlso
               IsEmpty(oCase.Subject) Then
              oCase.Subject = oCaseTypeSettings.CaseSubject
            End If

            If IsEmpty(oCase.Subject) Then
              If Me.Archive.Target IsNot Nothing Then
                oCase.Target = Me.Archive.Target
                oCase.Subject = $"{strCaptionText}: {DataBlock.GetRecordCaption(Me.Archive.Target)}"
              Else
                oCase.Subject = $"{strCaptionText}: Ziel unbekannt"
              End If
            End If
            oCase.Save(DataBlock)
          End If
        Next

        ' When the recipient source comes from table "7R", that record is loaded as a case and the
        ' archive's primary file is added to it.
        If RecipientSource IsNot Nothing AndAlso
           RecipientSource.TableID = "7R" Then
          Dim oFolder = New clCase(DataBlock, DataBlock.QueryRow(RecipientSource, False))
          oFolder.AddFile(Me.Archive.PrimaryFile)
        End If

      End If
    End If

  End Sub

  ''' <summary>
  ''' Builds one element named strTag with a recipient child per address; tag "To" with two
  ''' addresses gives
  ''' &lt;To&gt;&lt;recipient&gt;a&lt;/recipient&gt;&lt;recipient&gt;b&lt;/recipient&gt;&lt;/To&gt;.
  ''' </summary>
  Private Shared Function MailRecipientsToXml(strTag As String, oRecipientsList As MailAddressCollection) As String
    Dim recipientInfo As New XElement(strTag)
    recipientInfo.Add((From x In oRecipientsList Select MailRecipientToXElement(x.Address)))
    Return recipientInfo.ToString()
  End Function

  ''' <summary>
  ''' Adding the address as content lets XElement escape any markup characters in it.
  ''' </summary>
  Private Shared Function MailRecipientToXElement(strRecipient As String) As XElement
    Dim recipientInfo As New XElement(XName.Get("recipient", ""))
    recipientInfo.Add(strRecipient)
    Return recipientInfo
  End Function

  ''' <summary>
  ''' Serializes a single recipient string; "a@b" becomes "&lt;recipient&gt;a@b&lt;/recipient&gt;".
  ''' </summary>
  Private Shared Function MailRecipientToXml(strRecipient As String) As String
    Return MailRecipientToXElement(strRecipient).ToString()
  End Function

  ''' <summary>
  ''' Appends ";duplex" and then ";color" for set flags. The case-insensitive check avoids
  ''' duplicates when the specific-printer step already added them, so "P1;duplex" with both flags
  ''' becomes "P1;duplex;color".
  ''' </summary>
  Private Function AddPrinterOutputSpecifictions(strOutput As String, oReportData As clReportData) As String

    If Me.ReportData IsNot Nothing Then
      Dim ePrintFlags As enPrintFlags = oReportData.PrintFlags
      If (ePrintFlags And enPrintFlags.Duplex) > 0 Then
        If Not strOutput.ContainsCI(";duplex") Then
          strOutput = strOutput & ";duplex"
        End If
      End If
      If (ePrintFlags And enPrintFlags.Color) > 0 Then
        If Not strOutput.ContainsCI(";color") Then
          strOutput = strOutput & ";color"
        End If
      End If
    End If

    Return strOutput

  End Function

  ''' <summary>
  ''' Writes one spool record for a completed or failed output. Any exception is logged and
  ''' swallowed, so a spool failure never aborts the delivery itself.
  ''' </summary>
  Private Sub AddSpoolerPrintEntry(strOutput As String, strAdditionalRecipientInfo As String, strJobStatus As String)

    Try
      Dim oArchiveManager As clArchiveManager = If(Me.ArchiveReport, Me.Archive, Nothing)

      Dim oEntry As New clSpool(Me.DataBlock)
      oEntry.Row.Status = clRowData.enRowStatus.enPreparedForAdding
      oEntry.Providertyp = "Printed"
      ' The message names only the first segment. AdditionalInfos stores everything after the
      ' first ";", so "P1;color;duplex" stores "color;duplex" followed by the recipient info.
      oEntry.Message = "Printed To " & strOutput.Split(";"c)(0)
      ' JobID is the archive ID when archiving, otherwise the recipient's ID, which may be
      ' Nothing.
      oEntry.JobID = If(oArchiveManager Is Nothing, Me.Recipient?.FullID, oArchiveManager.Identifier.FullID)
      oEntry.BatchID = Me.ReportData.Identifier.Key
      oEntry.ZusatzID = Me.MassActionRunID

      oEntry.JobStatus = strJobStatus
      Dim strPrinter As String = ""
      If strOutput.Contains(";") Then
        strPrinter = strOutput.Split({";"c}, 2)(1)
      End If
      oEntry.AdditionalInfos = strPrinter & ";" & vbNewLine & strAdditionalRecipientInfo

      oEntry.uploadedDocumentInputID = Nothing
      oEntry.Startdatum = DateTime.Now
      oEntry.QuellobjektID = If(oArchiveManager Is Nothing,
                            Coalesce(Me.Recipient, Me.Identifier).FullID,
                            Me.DMSBarCodeKey)
      ' The document path is the archive's primary file when archiving, with ExportFileName as the
      ' fallback.
      oEntry.DocumentPath = MakeArchivePath(Coalesce(If(oArchiveManager IsNot Nothing, oArchiveManager.PrimaryFile.File, Me.ExportFileName), Me.ExportFileName))

      ' The letter recipient takes precedence over the main recipient for AddressID.
      oEntry.AddressID = Coalesce(Me.LetterRecipientAddress, Me.RecipientAddress)?.Key
      oEntry.Sender = If(Me.Sender IsNot Nothing, $"{Me.Sender.TableID}_{Me.Sender.Key}", "")
      oEntry.LetterReason = Me.LetterReason
      oEntry.PrintJob = Me.ToXml
      oEntry.Save()

      ' Remembers the last saved spool row, since an output path can write more than one entry.
      moPrintedSpoolEntry = New clRowIdentifier(oEntry.ID, oEntry.Owner, oEntry.Table)

      UpdateEventSpoolerId(oEntry)

    Catch ex As Exception
      mdLogger.LogException(NameOf(clPrintJob) & "." & NameOf(AddSpoolerPrintEntry), ex)
    End Try

  End Sub

  ''' <summary>
  ''' Writes the spool key into the archive's event record, and only for archived reports with a
  ''' valid identifier. Local events are the archive row itself, using the spool field that the
  ''' archive config defines for its table; central events are the primary file row, using field
  ''' 7Q6C5. In both cases the row is built from the identifier with status enReady and saved with
  ''' only the spool key set.
  ''' </summary>
  Private Sub UpdateEventSpoolerId(oSpoolerEntry As clSpool)
    If Me.ArchiveReport AndAlso
       Me.Archive IsNot Nothing AndAlso
       IsValidIdentifier(CType(Me.Archive, clArchiveManager).Identifier) AndAlso
       CType(Me.Archive, clArchiveManager).Archived Then

      If mdGlobals.Settings.DBProps.UseCentralEvents.Value = False Then
        ' update local event log entry
        Dim oEventRow As New clRowData(CType(Me.Archive, clArchiveManager).Identifier) With {.Status = clRowData.enRowStatus.enReady}
        Dim oArchiveConfig As New clArchive.clArchiveConfig(CType(Me.Archive, clArchiveManager).Identifier.TableID)
        oEventRow.SetFieldData(oArchiveConfig.SpoolIDFieldID, oSpoolerEntry.Key, False)
        oEventRow.Save(Me.DataBlock, Nothing, Nothing)
      Else
        ' update central event log entry
        Dim oEventRow As New clRowData(CType(Me.Archive, clArchiveManager).PrimaryFile.Identifier) With {.Status = clRowData.enRowStatus.enReady}
        oEventRow.SetFieldData("7Q6C5", oSpoolerEntry.Key, False)
        oEventRow.Save(Me.DataBlock, Nothing, Nothing)
      End If
    End If
  End Sub

End Class
