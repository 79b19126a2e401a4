' Sends letters to DATEV print over SFTP and reads back their results. The nested helper opens one
' zip file in the SFTP inbox in BeginBatch, writes each PDF into it in UploadPdf with a hidden
' control line stamped on page 1, and closes the zip in Commit, so calls must come in that order.
' Spool entries start at "910", move to "200 - OK" on commit, and then to "900" or "501" when
' UpdateProcessStatus reads the result CSVs from the outbox. After each full pass the result
' download is skipped for ten seconds.
Imports System.Globalization
Imports System.IO
Imports eAgentur.eBrief.clEBriefBase.Helper
Imports eAgentur.mdGlobals
Imports eAgentur.mdLogger
Imports eAgentur.mdTracer
Imports eAgentur.mdTools
Imports ICSharpCode.SharpZipLib.Zip
Imports Renci.SshNet.Sftp
Imports mimevel.common.Exceptions

Public Class clEBriefDatevPrint
  Inherits clEBriefSftpMitWeisszeileCommonBase

  Private Shared logger As clLogger = clLogger.Instance("eAgentur.EBrief.clEBriefDatevPrint", Microsoft.Extensions.Logging.LogLevel.Information)

  Friend Overrides Function GetBatchProviderName() As String
    Return "DATEV-Print-Batch"
  End Function

  Protected Overrides Function GetBatchIDsPrefix() As String
    Return "DATEV-Print-"
  End Function

  Protected Overrides Function GetDefaultSftpServerHost() As String
    Return "" 'use config
  End Function

  Public Overrides Function GetSpoolEntryTypeName() As String
    Return GetType(clEBriefDatevPrint).Name
  End Function

  Friend Overrides Function GetAccountConfigDialog() As Form
    Return New frmEBriefDatevPrintAccountConfiguration
  End Function

  Public Overrides Function CreateEBriefHelperInstance(strAccountAndPassword As String) As IEBriefCommonHelper
    Return New clEBriefDatevPrintHelper()
  End Function

  ''' <summary>
  ''' Add C5Spool Entry
  ''' </summary>
  ''' <param name="spoolerEntry"></param>
  Protected Overrides Sub InternalAddSpoolerEntry(spoolerEntry As clSpool)
    ' Every entry added through this provider starts with this status; OnBatchCommitted and the
    ' result CSVs move it on later.
    spoolerEntry.JobStatus = "910 - Auftrag an Druckerei übermittelt"

    MyBase.InternalAddSpoolerEntry(spoolerEntry)
  End Sub

  Public Overrides Sub OnBatchCommitted(oBatchItem As clSpool)
    ' C5Spool Status after the E-Brief Batch task is complete
    oBatchItem.JobStatus = "200 - OK"
  End Sub

  Protected Overrides Sub UpdateProcessStatusText(processId As String, strAccountAndPassword As String, ByRef processStatusText As String)
    ' The pooled data block is disposed when the Using block exits, including when parsing throws.
    Using x = clDataBlockPool.Acquire("clEBriefDatevPrint.UpdateProcessStatusText ParseResponse")
      UpdateProcessStatus(x.DataBlock, processId, processStatusText)
    End Using
  End Sub

  Friend Sub UpdateProcessStatus(oDataBlock As clDataBlock, processId As String, ByRef processStatusText As String)
    ' Throttle: a completed pass sets the valid-until mark ten seconds ahead, and calls inside
    ' that window return with processStatusText unchanged. An exception leaves the mark as it was,
    ' so the next call downloads again.
    If Date.Now >= mbResultCSVsValidUntil Then
      Dim strTempFolder As String = String.Empty
      Dim files As Dictionary(Of String, String) = UploadHelper.DownloadAndParseOutboxResultCsvs()
      For Each strFileKey As String In files.Keys
        ' Only CSV files reach MarkOutboxResultCsvFinished; other files are traced, or exported as
        ' PDFs when the debug flag is on and the program is not running in console mode.
        If Not strFileKey.EndsWithCI(".csv") Then
          If IsDebugFlagTrue("DATEV_PRINT_DOWNLOAD_RESULT_PDFS", False) AndAlso strFileKey.EndsWithCI(".pdf") AndAlso Not ConsoleOnly Then
            ' The export folder is resolved once per pass, on the first PDF. With the debug
            ' directory set, all trailing separators are trimmed and exactly one is added.
            ' Otherwise a temporary file name has ".pdf" replaced by a separator, which turns it
            ' into a folder path.
            If IsEmpty(strTempFolder) Then
              If IsNotEmpty(mdTools.GetDebugFlag("DATEV_PRINT_DOWNLOAD_RESULT_PDF_EXPORT_DIRECTORY")) Then
                strTempFolder = $"{mdTools.FixPath(GetDebugFlag("DATEV_PRINT_DOWNLOAD_RESULT_PDF_EXPORT_DIRECTORY")).TrimEnd(Path.DirectorySeparatorChar)}{Path.DirectorySeparatorChar}"
              Else
                strTempFolder = mdTemporaryFiles.GetTemporaryFileName("pdf", False, "", "").BuildUp.Replace(".pdf", Path.DirectorySeparatorChar)
              End If
            End If
            If CheckPath(strTempFolder, True, Nothing) Then
              Dim strFileAbsolutePath As String = strTempFolder & New clFileName(strFileKey).FileName & ".pdf"
              ' The downloaded content is a string, so it is encoded back to bytes as UTF-8 before
              ' writing. The file name is clFileName(strFileKey).FileName with ".pdf" appended.
              clArchiveStorage.WriteAllBytes(strFileAbsolutePath, Text.Encoding.UTF8.GetBytes(files(strFileKey)))
              TraceInfo($"Downloaded result pdf file {strFileKey} to {strFileAbsolutePath}")
            End If
          Else
            TraceInfo($"Skipped processing result file {strFileKey}")
          End If
        Else

          Dim sFileContent As String = FixCrLf(files(strFileKey))

          ' Dokument-ID;DATEV-Sendungsnummer;Versandzeit;FehlerhafteAdresse;
          If Not sFileContent.StartsWith("Dokument-ID;DATEV-Sendungsnummer;Versandzeit;FehlerhafteAdresse;" & vbCrLf) Then
            Throw New mimevel.common.Exceptions.MimevelException("EXPT-10001", "Die DATEV Antwortdatei hat eine unerwartete Headerzeile", "The DATEV response file has a unexpected header line", Nothing)
          End If

          ' The parsed table is read by the header names below, so its columns must match the
          ' header line checked above.
          Dim oDt As DataTable = clCSVImport.ParseString(sFileContent, Nothing, Nothing, Nothing, Nothing)

          'entspricht der RecordId 
          'Dokument-ID
          'Format: C5+Kunde-SCHNELL-Job-909
          'bzw so wie angeliefert wird die RecordId 
          'Dokument-ID2
          'Format: Kunde-SCHNELL-Job-909

          'Versandzeit
          'Format: JJJJ−MM−TT hh:mm:ss
          'Versandzeit2
          'Format: JJJJ−MM−TT
          'Versandzeit3
          'Format: hhmmss

          If oDt.Rows.Count > 0 Then

            ' Holds each batch ID touched by this file once, in the order first seen, for the
            ' batch check that follows.
            Dim sBatchList As New List(Of String)
            For Each dr As DataRow In oDt.Rows
              Dim strDokumentID As String = MakeText(dr.Item("Dokument-ID"))
              Dim strVersandzeit As String = MakeText(dr.Item("Versandzeit"))
              Dim strFehlerhafteAdresse As String = MakeText(dr.Item("FehlerhafteAdresse"))

              ' Only IDs with the "C5+" prefix that BuildWeisszeile writes into the DID field are
              ' matched. Three characters are cut off, so "C5+Kunde-SCHNELL-Job-909" looks up
              ' spool entry "Kunde-SCHNELL-Job-909". Other IDs are logged and skipped.
              If strDokumentID.StartsWith("C5+") Then
                Dim strOnlyDocumentID As String = strDokumentID.Substring(3)
                Dim objSpooleintrag As clSpool = clBaseSpooler.GetSpoolerEntryById(Of clSpool)(oDataBlock, strOnlyDocumentID)

                ' A missing spool entry throws and ends the pass. Rows saved before it stay saved,
                ' and the file is not marked finished.
                If objSpooleintrag Is Nothing Then
                  Throw New clLocalizedException("Der Spooleintrag für die in der Antwort angegebene Dokumenten-ID konnte nicht gefunden werden: {0}", strDokumentID)
                End If

                ' update db entry
                If strFehlerhafteAdresse = "1" Then
                  objSpooleintrag.JobStatus = "501 - Fehler im Adressfeld"
                Else
                  objSpooleintrag.JobStatus = "900 - Abgerechnet"
                End If

                objSpooleintrag.History = JoinNonEmpty(vbCrLf, objSpooleintrag.History, "Kuvertierzeitpunkt: " & strVersandzeit)

                ' update db entry
                objSpooleintrag.Save()

                If Not sBatchList.Contains(objSpooleintrag.BatchID) Then
                  sBatchList.Add(objSpooleintrag.BatchID)
                End If
              Else
                mdLogger.LogError("clEBriefDatevPrint.UpdateProcessStatus", $"Unerwartete DocumentID {strDokumentID} in Antwortdatei", Nothing)
              End If

            Next
            ' For each touched batch, the first entry returned for this provider name and batch ID
            ' is the batch record. The query then collects this type's entries in that batch whose
            ' C5804 text compares below "900 - Abgerechnet". Because the comparison is on text,
            ' "501 - Fehler im Adressfeld" and "200 - OK" are listed, while "910 - Auftrag an
            ' Druckerei übermittelt" is not.
            For Each strBatchID In sBatchList
              Dim objSpooleintrag As clSpool = clEBriefBase.Spooler.GetSpoolerEntriesByBatchId(Of clSpool)(oDataBlock, Me.GetBatchProviderName(), strBatchID).FirstOrDefault
              If objSpooleintrag IsNot Nothing Then
                Dim unhandledEntries As String = ""
                For Each spool As clSpool In clBaseSpooler.GetSpoolerEntriesEx(Of clSpool)(oDataBlock, New String() {"C5000", "C5999", "C5804"}, New String() {Me.GetSpoolEntryTypeName()},
                                                                                        Sub(osql As clSQLQuery)
                                                                                          osql.AddSimpleWhereClause("C5802", strBatchID, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                          osql.AddSimpleWhereClause("C5804", "900 - Abgerechnet", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_LessThan, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                                                                                        End Sub, False)
                  unhandledEntries &= $"{spool.ID}:{spool.JobStatus}{vbCrLf}"
                Next
                If IsEmpty(unhandledEntries) Then
                  ' Only the batch the caller asked about is marked settled and reported back
                  ' through processStatusText. Other batches in the file are checked, but their
                  ' records are left as they are.
                  If IsNotEmpty(processId) AndAlso strBatchID = processId Then
                    objSpooleintrag.JobStatus = "900 - Abgerechnet"
                    processStatusText = "900 - Abgerechnet"
                    objSpooleintrag.Save()
                  End If
                Else
                  ' Each listed entry appears as "ID:status" on its own line. The pass goes on,
                  ' and the file is still marked finished.
                  ShowError(_TF("Folgende Datensätze des Batches wurden noch nicht erfolgreich verarbeitet: {0}", unhandledEntries))
                End If
              Else
                mdTools.ShowError(_TF("clEBriefDatevPrint: Auftragsdatensatz {0} nicht gefunden", strBatchID))
              End If
            Next
          End If

          UploadHelper.MarkOutboxResultCsvFinished(strFileKey)
        End If
      Next
      ' Asked only when an export folder was set up and exists. Only the "Ja" answer (1000) opens
      ' the folder in the shell.
      If IsNotEmpty(strTempFolder) AndAlso CheckPath(strTempFolder, False, Nothing) AndAlso mdTools.ShowInfo(Nothing, _T("", Nothing), _T("", Nothing), Nothing, Nothing, {_Option("Ja", 1000), _Option("Nein", 2000)}, garveLin.Net.Tools.TaskDialog.TaskDialogIcon.Information, False, -1, -1) = 1000 Then
        ShellExecute("OPEN", strTempFolder, Nothing)
      End If
      ' Set only after every file has been handled, so it also throttles passes that found no
      ' files.
      mbResultCSVsValidUntil = Date.Now.AddSeconds(10)
    End If
  End Sub

#Region "Interface Implementations for IEBrief"

  ''' <summary>
  ''' Holds the upload state of one batch: BeginBatch creates the SFTP and zip streams, UploadPdf
  ''' writes into them, and Commit closes them. Calling UploadPdf without an open batch fails on the
  ''' Nothing zip stream.
  ''' </summary>
  Friend Class clEBriefDatevPrintHelper
    Inherits clSftpMitWeisszeileDruckereiHelperImpl

    Const cstrSftpProdFolder As String = "/Prod"
    Const cstrSftpTestFolder As String = "/Test"
    Const cstrSftpInboxFolder As String = "/Input"
    Const cstrSftpOutboxFolder As String = "/Output"
    Private moUploadSftpStream As SftpFileStream = Nothing
    Private moUploadZipStream As ZipOutputStream = Nothing

    Friend Sub New()
      MyBase.New()
      ' Set before any batch starts; each batch is sent as the single zip file named by
      ' MakeInboxZipFilePath.
      mbCreateBatchFolders = False
    End Sub

    ''' <summary>
    ''' Builds "*startsend", then "#*key:value" for each entry, then "#$". For example, simplex,
    ''' country DE, postcode 12345, attachments "a.pdf;b.pdf" and document "X1" give
    ''' "*startsend#*A:Simplex#*D:&lt;dd.MM.yyyy&gt;#*L:DE#*Z:12345#*B:a.pdf|b.pdf#*V:DATEV-Print#*DID:C5+X1#$".
    ''' Duplex is read from mbPrintDuplex.
    ''' </summary>
    Protected Overrides Function BuildWeisszeile(strDocumentID As String,
                                                 bPrintDuplex As Boolean,
                                                 bPrintColor As Boolean,
                                                 strPaper As String,
                                                 strEnvelope As String,
                                                 oAddress As clAddress,
                                                 bSendTroughDPAG As Boolean,
                                                 strKostenstelle As String,
                                                 dSendDate As DateTime?) As String

      Dim dWeisszeileParameter As New Dictionary(Of String, String)
      dWeisszeileParameter.Add("A", If(mbPrintDuplex, "Duplex", "Simplex"))
      If Not dSendDate.HasValue Then
        ' Without a send date, the date is four hours from now, so a call at 22:00 gives the next
        ' day's date.
        dSendDate = Date.Now.AddHours(4)
      End If
      dWeisszeileParameter.Add("D", dSendDate.Value.ToString("dd.MM.yyyy", NumberFormatInfo.InvariantInfo))

      ' A missing address or an empty country or postcode falls back to "DE" and "00000", so both
      ' keys are always present.
      If oAddress IsNot Nothing AndAlso IsNotEmpty(oAddress.Land) Then
        dWeisszeileParameter.Add("L", oAddress.Land)
      Else
        dWeisszeileParameter.Add("L", "DE")
      End If
      If oAddress IsNot Nothing AndAlso IsNotEmpty(oAddress.PLZ) Then
        dWeisszeileParameter.Add("Z", oAddress.PLZ)
      Else
        dWeisszeileParameter.Add("Z", "00000")
      End If

      ' Commas and semicolons become "|" and empty items are dropped, so "a.pdf,;b.pdf" becomes
      ' "a.pdf|b.pdf". The field itself is overwritten, and "B" is written even when there are no
      ' attachments.
      If MakeText(mstrAttachments).Length > 0 Then mstrAttachments = String.Join("|"c, mstrAttachments.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries))
      dWeisszeileParameter("B") = mstrAttachments

      dWeisszeileParameter.Add("V", "DATEV-Print")

      ' UpdateProcessStatus relies on this "C5+" prefix to recognise its own rows in the result
      ' CSV.
      dWeisszeileParameter.Add("DID", String.Format("C5+{0}", strDocumentID))

      Dim oweisszeile = New Text.StringBuilder()
      oweisszeile.Append("*startsend")

      For Each oItem In dWeisszeileParameter
        oweisszeile.AppendFormat("#*{0}:{1}", oItem.Key, oItem.Value)
      Next
      oweisszeile.Append("#$")

      Return oweisszeile.ToString
    End Function

    Protected Overrides Function GetSFTPInbox() As String
      ' TestBox picks the root folder, giving "/Test/Input" or "/Prod/Input".
      If SFTPDruckConfig.Instance.TestBox Then
        Return cstrSftpTestFolder & cstrSftpInboxFolder
      Else
        Return cstrSftpProdFolder & cstrSftpInboxFolder
      End If
    End Function

    Public Overrides Function GetOutboxFolderPath() As String
      If SFTPDruckConfig.Instance.TestBox Then
        Return cstrSftpTestFolder & cstrSftpOutboxFolder
      Else
        Return cstrSftpProdFolder & cstrSftpOutboxFolder
      End If
    End Function

    Public Overrides Function BeginBatch(strMassActionRunID As String) As String
      Dim strBatchID As String = MyBase.BeginBatch(strMassActionRunID)
      ' The remote zip is created as soon as the batch begins, and each PDF entry is streamed
      ' straight into it.
      moUploadSftpStream = mSftpConnection.Create(MakeInboxZipFilePath(strBatchID))
      moUploadZipStream = New ZipOutputStream(moUploadSftpStream)
      Return strBatchID
    End Function

    ''' <summary>
    ''' Left empty, so no stop file is written. BatchCancel still deletes one at GetStopFilePath if
    ''' it exists.
    ''' </summary>
    Protected Overrides Sub CreateStopFile()

    End Sub

    ''' <summary>
    ''' The zip stream is closed first so its closing data is written into the SFTP stream before
    ''' that stream closes. A rollback flushes and closes the streams the same way, and deleting the
    ''' remote zip is left to BatchCancel. The fields are reset to Nothing, so a second call does
    ''' nothing.
    ''' </summary>
    Public Overrides Sub Commit(doCommit As Boolean)
      If moUploadZipStream IsNot Nothing Then
        If Not doCommit Then
          moUploadZipStream.Flush()
        End If
        moUploadZipStream.Close()
        moUploadZipStream = Nothing
      End If
      If moUploadSftpStream IsNot Nothing Then
        If Not doCommit Then
          moUploadSftpStream.Flush()
        End If
        moUploadSftpStream.Close()
        moUploadSftpStream = Nothing
      End If
    End Sub

    Public Overrides Function UploadPdf(processID As String, documentKey As String, quellobjektID As String, fileBytes As Byte(), oAddress As clAddress, strSubject As String) As String
      ' The name "documentKey_quellobjektID" is both the zip entry's base name and the key
      ' recorded in moUploadedFiles.
      Dim name As String = $"{documentKey}_{quellobjektID}"

      Dim wl As String = BuildWeisszeile(documentKey,
                                         mbPrintDuplex,
                                         mbPrintColor,
                                         mstrPaper,
                                         mstrEnvelope,
                                         oAddress,
                                         True,
                                         mstrKostenstelle,
                                         mdSendDate)

      TraceInfo($"Weisszeile {wl}")

      Dim p As New garveLin.Net.Tools.Pdf(fileBytes)
      Dim p1 As garveLin.Net.Tools.WritablePdfPage = p.Page(1)
      ' White text on white paper keeps the control line invisible; the debug flag draws it in red
      ' so it can be checked.
      If IsDebugFlagTrue("SFTP_DRUCK_WEISSZEILE_VISIBLE", False) Then
        p1.SetColor(System.Drawing.Color.Red)
        p1.SetFillColor(System.Drawing.Color.Red)
      Else
        p1.SetColor(System.Drawing.Color.White)
        p1.SetFillColor(System.Drawing.Color.White)
      End If
      ' The text is 2-point Arial, placed 18 mm in from the left at page height minus 5 mm.
      p1.DrawText(wl, garveLin.Net.Tools.Pdf.MMtoPdf(18.0F), p1.Size.Height - garveLin.Net.Tools.Pdf.MMtoPdf(5.0F), "Arial", 2.0)

      ' The entry is opened before its bytes are written, which places the stamped PDF into its
      ' own zip entry.
      moUploadZipStream.PutNextEntry(New ZipEntry(clSftpMitWeisszeileDruckereiHelperImpl.MakeFileName(name)))
      Dim bytes As Byte() = p.GetResultPdfBytes
      ' The debug copy is written to a local temporary file before the bytes go into the zip.
      If IsDebugFlagTrue("SFTP_DRUCK_SAVE_PDF_WITH_WEISSZEILE", False) Then
        Dim filebase As String = mdTemporaryFiles.GetTemporaryFileName("pdf", True, "", "").BuildUp()
        TraceInfo($"clEBriefSftp Upload PDF{filebase}")
        clArchiveStorage.WriteAllBytes(filebase, bytes)
      End If
      moUploadZipStream.Write(bytes, 0, bytes.Length)

      moUploadedFiles.Add(name, documentKey)
      Return name
    End Function

    Public Overrides Sub CancelLetter(strBatchID As String, eBriefLetterID As String, bToTrashcan As Boolean)
      ' Letters cannot be removed one by one because they are already inside the batch's single
      ' uploaded zip.
      Throw New MimevelException("Can't remove single letter in uploaded zip file")
    End Sub

    Friend Overloads Function DownloadDocument(strBatchID As String, strLetterID As String) As Byte()
      Throw New MimevelException("Can't download single letter from uploaded zip file")
    End Function

    Protected Overrides Function GetStopFilePath(strBatchID As String) As String
      Return $"{GetSFTPInbox}/{strBatchID}._STOP"
    End Function

    Protected Overrides Function GetInboxFilePath(strBatchID As String, strFileName As String) As String
      ' Any non-empty file name throws an exception.
      If IsNotEmpty(strFileName) Then Throw New MimevelException($"strFileName must be zero for DATEV Print")
      Return $"{GetSFTPInbox}/{strFileName}"
    End Function

    Public Function MakeInboxZipFilePath(strBatchID As String) As String
      ' For batch "B7" with TestBox on, this gives "/Test/Input/mimevel_B7.zip".
      Return $"{GetSFTPInbox}/mimevel_{strBatchID}.zip"
    End Function

    Public Function MakeStopFileName(strBatchID As String) As String
      Return $"mimevel_{strBatchID}.STOP"
    End Function

    ''' <summary>
    ''' Left empty, so releasing a batch sends nothing more to the server.
    ''' </summary>
    Public Overrides Sub BatchReleaseToPrint(strBatchID As String)
    End Sub

    Public Overrides Sub BatchCancel(strBatchID As String)
      ' Each delete runs only after an existence check, so cancelling a batch whose files are
      ' already gone does not fail.
      ExecuteWithSFTPConnection(
        Sub()
          'Datev lässt einen Onlinezugriff auf die eBriefe nicht zu sondern erlaubt nur den sernden der Daten, somit ist es möglich die Datei zu löschen
          If mSftpConnection.Exists(MakeInboxZipFilePath(strBatchID)) Then
            mSftpConnection.DeleteFile(MakeInboxZipFilePath(strBatchID))
          End If
          If mSftpConnection.Exists(GetStopFilePath(strBatchID)) Then
            mSftpConnection.DeleteFile(GetStopFilePath(strBatchID))
          End If
        End Sub)
    End Sub

    ''' <summary>
    ''' Unlike UpdateProcessStatus, there is no header check here. DocumentId keeps its "C5+"
    ''' prefix, an empty Versandzeit becomes DateTime.MinValue, and any other value must match
    ''' "yyyy-MM-dd HH:mm:ss" exactly or ParseExact throws.
    ''' </summary>
    Public Overrides Function ParseOutboxResultCsv(strCsv As String) As List(Of clSFTPDruckResponse)
      Dim oResult As New List(Of clSFTPDruckResponse)
      Dim oDt As DataTable = clCSVImport.ParseString(strCsv, Nothing, Nothing, Nothing, Nothing)

      'entspricht der RecordId 
      'Dokument-ID
      'Format: C5+Kunde-SCHNELL-Job-909
      'bzw so wie angeliefert wird die RecordId 
      'Dokument-ID2
      'Format: Kunde-SCHNELL-Job-909

      'Versandzeit
      'Format: JJJJ−MM−TT hh:mm:ss
      'Versandzeit2
      'Format: JJJJ−MM−TT
      'Versandzeit3
      'Format: hhmmss

      For Each dr As DataRow In oDt.Rows
        oResult.Add(New clSFTPDruckResponse With {
          .DocumentId = MakeText(dr.Item("Dokument-ID")),
          .PrintDate = If(IsNotEmpty(MakeText(dr.Item("Versandzeit"))),
                          DateTime.ParseExact(MakeText(dr.Item("Versandzeit")), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                          DateTime.MinValue),
          .Versender = "DATEV-Print"
          })
      Next
      Return oResult
    End Function

  End Class 'clEBriefDatevPrintHelper


#End Region


End Class
