' Prints selected spool (SP) documents in batches, with one work item for each recipient address.
' Process loads the selected documents, groups them by address and by a collate key into
' RunnerData, and only then starts the mass action. Every runner reads the same fully built
' dictionary. For each group, a runner optionally renders a pre-letter report, collects PDF paths,
' merges them when there are several, and prints the result as one job. It then marks each source
' spool entry as finished and links its source object to the new print spool entry.
Imports System.Data.Common
Imports System.IO
Imports mimevel.common.Exceptions

Public Class clPrintSpoolerDocumentsMassAction
    Inherits clMassAction(Of clPrintSpoolerDocumentsMassAction.RunnerData)

    ''' <summary>
    ''' Shared by every runner that RunnerFactory creates. It is filled completely in Process before
    ''' Start, so the runners only read it.
    ''' </summary>
    Public Class RunnerData
        Public Printer As String
        Public CombineRecipients As Boolean
        Public PreLetterReportID As String

        ''' <summary>
        ''' Keyed by spool AddressID. Each list holds one DocumentsToCombine per distinct collate
        ''' key for that address.
        ''' </summary>
        Public DocumentsOfRecipients As New Dictionary(Of String, List(Of DocumentsToCombine))
    End Class

    ''' <summary>
    ''' One printed output. Every spool document in SpoolDocuments is merged into a single PDF and
    ''' printed with PrintFlags.
    ''' </summary>
    Public Class DocumentsToCombine
        Public CollateKey As String
        Public SpoolDocuments As New List(Of clSpool)
        Public PrintFlags As String = ""
    End Class

    Private oTargetsRowIdentifierList As IEnumerable(Of clRowIdentifier)

    Private Sub New(
            oDataBlock As clDataBlock,
            oProgress As clProgressCallback,
            oList As IEnumerable(Of clRowIdentifier),
            oAdditionalInfos As RunnerData)

        ' The configured MassActionPrintThreads value is passed to the base class together with
        ' fixed arguments.
        MyBase.New(
            oDataBlock, oProgress,
            oList, oAdditionalInfos,
            False, 200, mdGlobals.Settings.DBProps.MassActionPrintThreads.Value, Nothing)
    End Sub


    ''' <summary>
    ''' The batch of IDs is not used. Each runner looks up its recipient's documents in the shared
    ''' RunnerData instead.
    ''' </summary>
    Public Overrides Function RunnerFactory(ByVal lNumber As Integer, ByVal oSetIDs() As clRowIdentifier) _
        As clMassActionGeneric(Of clRowIdentifier, RunnerData).clMassActionRunner

        Return New clPrintSpoolerDocumentsMassActionRunner(Me, AdditionalInfos, lNumber)
    End Function

    Public Shared Sub Process(ByVal oDataBlock As clDataBlock, ByVal oProgress As clProgressCallback,
                              oList As IEnumerable(Of clRowIdentifier),
                              strPrinter As String, bCombineRecipients As Boolean, strPreLetterReportID As String)
        Try

            ' An empty selection returns early, but the Finally block still runs, so
            ' oProgress.Done is always called.
            If Not oList.Any Then
                Exit Sub
            End If

            'Additionalinfo Paket erstellen
            Dim oAdditionalInfos As New clPrintSpoolerDocumentsMassAction.RunnerData With {
                .Printer = strPrinter,
                .CombineRecipients = bCombineRecipients,
                .PreLetterReportID = strPreLetterReportID
            }


            'Sammle zuerst alle Sichtungen (SP) nach Adressen (AD)
            If (From x As clRowIdentifier In oList Where Not x.Table Is xtbl.SP.Table).Select(Function(x) x).Any Then
                ' The selection is rejected if any entry comes from a table other than SP.
                Throw New clLocalizedException("Diese Funktion ist nur mit Einträgen aus der Spool-Tabelle (SP) möglich")
            End If

            Dim oTargets As New List(Of clRowIdentifier)

            Dim colParams As New List(Of DbParameter)
            ' The owner is taken from the first selected entry. Selected IDs belonging to another
            ' owner are therefore filtered out by the query.
            colParams.Add(DBLayer.NewParameter("@Owner", oList.First.Owner))
            colParams.Add(mdGlobals.DBLayer.CreateIdListSqlDataRecord("@ArrayID", oList.Select(Function(ri) ri.Key)))

            ' Ordering by address and then by AdditionalInfos means the documents of one recipient
            ' with equal flags are added to their group lists next to each other.
            For Each oDocument As clSpool In clDataEngine.GetObjectsFromQuery(Of clSpool)(oDataBlock, xtbl.SP.Table, "SP_Owner=@Owner AND SP_ID IN (SELECT Id FROM @ArrayID) ORDER BY SP_AddressID ASC, SP_AdditionalInfos ASC", colParams.ToArray, Nothing)
                Dim oRecipient As clPossibleObjectsList.clRecipient
                Dim strCollateKey As String

                ' Documents without an AddressID are skipped entirely. They are neither grouped
                ' nor added as print targets.
                If Not String.IsNullOrEmpty(oDocument.AddressID) Then
                    Try
                        oRecipient = oList.ToList.Find(Function(oID As clRowIdentifier) oID.Key = oDocument.Key AndAlso oID.Owner = oDocument.Owner AndAlso oID.TableID = oDocument.TableID)
                        oDocument.Recipient = oRecipient

                    Catch ex As Exception
                        mdLogger.SilentlyIgnoreException(ex)
                    End Try

                    Dim strInfos As String = ""
                    ' Only documents whose provider type is "Printed" contribute print flags,
                    ' namely the first line of their AdditionalInfos. All other documents keep
                    ' empty flags.
                    If oDocument.Providertyp = "Printed" Then
                        strInfos = mdTypes.MakeText(oDocument.AdditionalInfos)
                        strInfos = strInfos.Split(vbCrLf)(0)
                    End If
                    ' With combining enabled, documents of one address that share the same first
                    ' flag line go into one group. For example, two documents for address A with
                    ' flags "X" produce one print job. Without combining, each document's own ID
                    ' is the key, so each document is printed separately.
                    If bCombineRecipients Then
                        strCollateKey = strInfos
                    Else
                        strCollateKey = oDocument.ID
                    End If

                    Dim strAddressID As String = oDocument.AddressID
                    Dim oCollatedDocumentList As List(Of DocumentsToCombine) = Nothing
                    If Not oAdditionalInfos.DocumentsOfRecipients.TryGetValue(strAddressID, oCollatedDocumentList) Then
                        oCollatedDocumentList = New List(Of DocumentsToCombine)
                        oAdditionalInfos.DocumentsOfRecipients.Add(strAddressID, oCollatedDocumentList)
                    End If

                    Dim oDoc As DocumentsToCombine = oCollatedDocumentList.Where(Function(x) x.CollateKey = strCollateKey).FirstOrDefault

                    If oDoc Is Nothing Then
                        oDoc = New DocumentsToCombine With {
                        .CollateKey = strCollateKey,
                        .PrintFlags = strInfos
                    }
                        oCollatedDocumentList.Add(oDoc)
                    End If

                    ' The document is appended to its group, so a group's documents keep the order
                    ' in which the query returned them.
                    oDoc.SpoolDocuments.Add(oDocument)

                    'Collect recipients
                    Dim oRI As New clRowIdentifier(strAddressID, xtbl.AD.Table)
                    ' Each address becomes exactly one work item, however many documents it has.
                    ' This relies on clRowIdentifier equality for the duplicate check.
                    If Not oTargets.Contains(oRI) Then
                        oTargets.Add(oRI)
                    End If
                End If
            Next

            If oTargets.Count = 0 Then
                ' This is reached when none of the selected documents had an address.
                Throw New clLocalizedException("Keine Dokumente ausgewählt")
            End If

            Dim oThis As New clPrintSpoolerDocumentsMassAction(oDataBlock, oProgress, oTargets, oAdditionalInfos)
            oThis.Start()

        Catch ex As Exception
            ' Errors are shown to the user rather than passed to the caller.
            mdTools.ShowError(ex, Nothing, True)
        Finally
            oProgress.Done(True)
        End Try
    End Sub

    Public Class clPrintSpoolerDocumentsMassActionRunner
        Inherits clMassActionGeneric(Of clRowIdentifier, RunnerData).clMassActionRunner

        Private moAdditionalInfos As clPrintSpoolerDocumentsMassAction.RunnerData

        Public Sub New(ByVal oMassAction As clPrintSpoolerDocumentsMassAction, ByVal oAdditionalInfos As RunnerData, ByVal lNumber As Integer)
            MyBase.New(oMassAction, lNumber, False, Nothing)
            Me.moAdditionalInfos = oAdditionalInfos
        End Sub

        ''' <summary>
        ''' Runs once per recipient address and processes every group of that address in turn. An
        ''' exception aborts the remaining groups of this recipient.
        ''' </summary>
        Public Overrides Function WorkItem(ByVal ridRecipient As clRowIdentifier) As Object

            ' Every target was created from a dictionary key in Process, so this check only fails
            ' if the two sets disagree.
            If Not moAdditionalInfos.DocumentsOfRecipients.ContainsKey(ridRecipient.Key) Then
                Throw New MimevelException($"Internal error in clPrintSpoolerdocumeentsMassAction Process: Key {ridRecipient.Key} not in DocumentsOfRecipients collection")
            End If

            Dim lstDocuments As List(Of DocumentsToCombine) = moAdditionalInfos.DocumentsOfRecipients(ridRecipient.Key)
            Dim oRecipient As New clAddress(Datablock, ridRecipient)

            Dim strPrinter As String = moAdditionalInfos.Printer
            Select Case strPrinter
                Case "Datei: Wunschversand"
                Case "Datei: E-Mail Versand"
                Case "Datei: E-Mail Outlook"
            End Select

            For Each oEntry As DocumentsToCombine In lstDocuments

                Dim colSingleDocumentPath As New List(Of String)

                ' AdditionalInfos and moAdditionalInfos refer to the same RunnerData passed in by
                ' RunnerFactory.
                If mdTools.IsNotEmpty(AdditionalInfos.PreLetterReportID) Then
                    'Anschreiben hat nur den Serienbriefparameter als angehängte Einträge auf SP5
                    'Erzeuge zum/zu den Anschreiben ein eigenes Dokument
                    For Each oSingle As clSpool In oEntry.SpoolDocuments
                        ' Only the first document of the group reports that the pre-letter is
                        ' being generated. The others report that they are waiting for it.
                        If oSingle Is oEntry.SpoolDocuments.First Then
                            MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Erzeuge Vorbrief", Nothing))
                        Else
                            MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Warte auf Vorbrief", Nothing))
                        End If

                    Next

                    ' The pre-letter is a report from table RE run for this recipient address.
                    ' LoadAndRunReport returns error text, and any non-empty text aborts the work
                    ' item.
                    Dim oJob As New clPrintJob(Datablock, New clRowIdentifier(AdditionalInfos.PreLetterReportID, xtbl.RE.Table)) With {.Recipient = ridRecipient}

                    Dim strError As String = oJob.LoadAndRunReport(True)

                    If mdTools.IsNotEmpty(strError) Then
                        Throw New clLocalizedException("Das Anschreiben konnte aufgrund eines Fehlers nicht erzeugt werden: " & strError)
                    End If

                    Dim strPath As String = mdTemporaryFiles.GetTemporaryFileName("pdf", True, "Vorbrief", "").BuildUp

                    oJob.ExportReport(oJob.Report, mdReport.enExportFormat.PDF, strPath, mdReport.enExportIntention.Saving, "")

                    ' The pre-letter path is added before any document path, so it becomes the
                    ' first pages of the merged PDF.
                    colSingleDocumentPath.Add(strPath)

                End If

                For Each oSingle As clSpool In oEntry.SpoolDocuments
                    MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Erzeuge PDF", Nothing))

                    ' Documents already marked "902 collected finished" are not added to the merge
                    ' again, so a repeated run does not reprint them.
                    If oSingle.JobStatus = "902 collected finished" Then
                        MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Bereits exportiert", Nothing))
                    Else
                        colSingleDocumentPath.Add(GetPdfPathFromDocument(oSingle))
                        MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Kombiniere Dokumente", Nothing))
                    End If
                Next

                Dim strPdfPath As String

                ' Several paths, such as a pre-letter plus one document, are merged into a new
                ' temporary file. Each input is opened through clArchiveStorage.
                If colSingleDocumentPath.Count > 1 Then

                    strPdfPath = mdTemporaryFiles.GetTemporaryFileName("pdf", True, "", "").BuildUp

                    Using oOutputStream As FileStream = File.Create(strPdfPath, 65536)
                        garveLin.Net.Tools.Pdf.CombinePDFs(colSingleDocumentPath.ToArray, AddressOf clArchiveStorage.OpenArchiveFileStreamForReading, oOutputStream)
                    End Using
                Else
                    'Verwende das komplette PDF direkt zum Druck
                    strPdfPath = GetPdfPathFromDocument(oEntry.SpoolDocuments.Item(0))
                End If


                For Each oSingle As clSpool In oEntry.SpoolDocuments
                    If oSingle.JobStatus <> "902 collected finished" Then
                        MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Drucke kombiniertes Dokument", Nothing))
                    End If
                Next

                ' The returned identifier is the spool entry created by the new print job. It is
                ' written back to each source document below.
                Dim oNewPrintJobRI As clRowIdentifier = PrintDocument(strPdfPath, strPrinter, oEntry.PrintFlags, ridRecipient)

                For Each oSingle As clSpool In oEntry.SpoolDocuments
                    If oSingle.JobStatus <> "902 collected finished" Then
                        MassAction.Progress.FireItemStarted(oSingle.Recipient, mdGlobals._T("Gedruckt", Nothing))
                        LinkArchiveToNewSpoolEntry(oSingle, oNewPrintJobRI)
                        If oSingle.Message = "Printed To Drucker: Sammeln" Then
                            oSingle.Message = "Collated printed in ID " & oNewPrintJobRI.Key
                            oSingle.AdditionalInfos = oEntry.PrintFlags
                        End If
                        ' Setting this status and saving marks the document as done. The skip
                        ' checks above rely on this status.
                        oSingle.JobStatus = "902 collected finished"
                        oSingle.Save()
                    End If
                Next

                ' Only groups with several documents delete the printed file afterwards. The
                ' original document file of a single-document group must not be deleted.
                If oEntry.SpoolDocuments.Count > 1 Then
                    mdAutoUpdate.TryKill(strPdfPath, 3)
                End If
            Next

            Return Nothing
        End Function


        ''' <summary>
        ''' Records the new print spool key on the row the spool entry was created from. Sources
        ''' with prefix "72", "70", "71" or "7A" use the field formed by the row's TableID followed
        ''' by "6C5". Sources with prefix "7Q" are queried instead and use field "7Q6C5". Other
        ''' prefixes are left unchanged.
        ''' </summary>
        Private Sub LinkArchiveToNewSpoolEntry(
            ByVal oExistingSpoolEntry As clSpool,
            ByVal ridNewPrintedSpoolEntry As clRowIdentifier)

            If oExistingSpoolEntry.QuellobjektID.StartsWithAnyOf("72", "70", "71", "7A") Then
                Dim ri As clRowIdentifier = ParseQuellobjektID(oExistingSpoolEntry.QuellobjektID)
                Dim rd As clRowData = Datablock.GetRow(ri, False, False)
                rd.SetFieldData(rd.TableID & "6C5", ridNewPrintedSpoolEntry.Key, False)
                rd.Save(Datablock, Nothing, Nothing)
            ElseIf oExistingSpoolEntry.QuellobjektID.StartsWith("7Q") Then
                Dim ri As clRowIdentifier = ParseQuellobjektID(oExistingSpoolEntry.QuellobjektID)
                Dim rd As clRowData = Datablock.QueryRow(ri, False)
                rd.SetFieldData("7Q6C5", ridNewPrintedSpoolEntry.Key, False)
                rd.Save(Datablock, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Only the text before the first "+" is used. For "7Q123+abc", the first segment is
        ''' "7Q123": the identifier gets "123" after the two-character prefix, the whole segment,
        ''' and the prefix "7Q".
        ''' </summary>
        Public Shared Function ParseQuellobjektID(ByVal strQuellobjektID As String) As clRowIdentifier
            Dim colParts As String() = strQuellobjektID.Split("+"c)

            Return New clRowIdentifier(colParts(0).Substring(2), colParts(0), colParts(0).Substring(0, 2))
        End Function

        ''' <summary>
        ''' The extension check ignores case, so ".PDF" files are used directly. Any other extension
        ''' goes to CreateTemporaryPdfFromDocument, which throws and aborts the work item.
        ''' </summary>
        Private Function GetPdfPathFromDocument(ByVal oSpoolEntry As clSpool) As String
            Dim strPath As String

            strPath = mdTools.FixPath(oSpoolEntry.DocumentPath)

            If Not Path.GetExtension(strPath).EqualsCI(".pdf") Then
                strPath = CreateTemporaryPdfFromDocument(strPath)
            End If

            Return strPath
        End Function

        Private Function CreateTemporaryPdfFromDocument(ByVal strFilePath As String) As String
            Throw New clLocalizedException("Derzeit können nur PDFs kombiniert werden")
        End Function

        ''' <summary>
        ''' Wraps the PDF bytes in a clPDFReport on a dummy row and prints it as an already finished
        ''' job. The output string is the printer joined with the flags using ";", after leading and
        ''' trailing semicolons are trimmed from the flags. A non-empty error from PrintReport is
        ''' raised as an exception.
        ''' </summary>
        Private Function PrintDocument(ByVal strPdfFile As String, ByVal printer As String, ByVal printFlags As String, ridRecipientAdress As clRowIdentifier) As clRowIdentifier
            Dim oJob As clPrintJob = clPrintJob.CreateEmpty(Datablock)

            Dim oReport As clPDFReport
            oReport = New clPDFReport(
                    Datablock,
                    New clRowData(mdFieldmap.DummyRow()),
                    oJob,
                    clArchiveStorage.ReadAllBytes(strPdfFile),
                    0)
            oJob.Recipient = ridRecipientAdress
            oJob.ReportData.Parameter = "B0000"

            oJob.Output = mdGlobals.JoinNonEmpty(";", printer, mdTypes.MakeText(printFlags).Trim(";"c))
            oJob.Status = clPrintJob.enPrintJobStatus.enFinished
            oJob.Report = oReport

            Dim strError As String
            strError = oJob.PrintReport(True)

            If mdTools.IsNotEmpty(strError) Then
                Throw New MimevelException(strError)
            End If

            Return oJob.PrintedSpoolEntry

        End Function

    End Class

End Class
