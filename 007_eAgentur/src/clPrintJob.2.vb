' Sets up archiving and document numbering for a print job, then exports the report and stores it
' in the archive or the receipt store. SetupArchiveAndDocumentNumber decides whether archiving
' stays on by matching the recipient's table against the report's ArchiveTableId and Parameter
' strings. It then builds Suffix and InternalKey and gets a document number either through an
' archive manager (central events) or through a receipt object. WorkerArchiveReport reads the
' state that setup leaves in ArchiveReport, Suffix, InternalKey, Documentnumber, Archive and
' Receipt, so it must run after setup. PrepareForMassReportArchiving clears per-recipient state
' and reruns setup for the next recipient.
Option Strict On
Option Explicit On 
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Xml.Serialization
Imports eAgentur.xtbl
Imports eAgentur.Reporting.mdReport
Imports [Enum] = System.Enum
Imports mimevel.common.Exceptions

Partial Public Class clPrintJob
    Inherits clManagedClassWithIdentifier

    ''' <summary>
    ''' Uses the job's ReportData when no report data is passed. Suffix and InternalKey are
    ''' rewritten in place, and WorkerArchiveReport relies on the composed values.
    ''' </summary>
    Friend Sub SetupArchiveAndDocumentNumber(Optional ByVal oReportData As clReportData = Nothing)
        If oReportData Is Nothing Then oReportData = ReportData

        ' Without a recipient there is nothing to archive against, so archiving is switched off
        ' and the method returns before any suffix or numbering work.
        If ArchiveReport AndAlso Recipient Is Nothing Then
            TraceInfo("SetupArchiveAndDocumentNumber: Recipient is nothing, no ArchiveReport possible")
            ArchiveReport = False
            Return
        ElseIf ArchiveReport Then
            ' Contains is a plain substring test on the ArchiveTableId string, so the recipient's
            ' table ID only has to appear somewhere in it.
            If Not String.IsNullOrWhiteSpace(oReportData.ArchiveTableId) AndAlso oReportData.ArchiveTableId.Contains(Recipient.TableID) Then
                If Recipient.Table.TableID.IsAnyOf("20", "80") AndAlso RecipientAddress IsNot Nothing AndAlso oReportData.ArchiveTableId.ContainsAnyOf("10", "80") Then
                    ' If ArchiveTableId holds both "80" and "10", the "80" branch wins because it
                    ' is tested first. The GetRow results are not kept, so these calls matter only
                    ' for their effect on DataBlock.
                    If oReportData.ArchiveTableId.ContainsAnyOf("80") Then
                        'Leider müssen wir uns hier die Zeile selber suchen
                        DataBlock.GetRow(New clRowIdentifier(RecipientPerson.Key, RecipientPerson.Owner, xtbl.BN.Table), False, False)
                    ElseIf oReportData.ArchiveTableId.ContainsAnyOf("10") Then
                        DataBlock.GetRow(RecipientPerson, False, False)
                    ElseIf Not oReportData.ArchiveTableId.ContainsAnyOf("B0", "70", "72", "71", "7A") AndAlso Not Archive.CanArchive Then
                        Diagnostics.Trace.Assert(False, "unsupported ReportData.ArchiveTableId: " & oReportData.ArchiveTableId)
                        ArchiveReport = False
                        TraceInfo("SetupArchiveAndDocumentNumber: setting ArchiveReport=false, Recipient-Field not in ArchiveTableId")
                    End If
                End If
            ElseIf Not oReportData.Parameter.Contains(Recipient.Table.KeyField.FieldID) Then
                'Die Befüllung von Empfänger, Liegenschaft oder Kostenstelle, die mit nur übergeben werden, muss hier durchgeführt werden.
                If oReportData.Parameter.Contains("B0000") AndAlso Recipient.Table.TableID.IsAnyOf("10", "50", "50", "13", "B0") AndAlso RecipientAddress IsNot Nothing Then
                    DataBlock.GetRow(RecipientAddress.Identifier, False, False)
                ElseIf Recipient.Table.TableID.IsAnyOf("20", "80") AndAlso RecipientAddress IsNot Nothing AndAlso oReportData.Parameter.ContainsAnyOf("10000", "80000") Then
                    If oReportData.Parameter.ContainsAnyOf("80000") Then
                        DataBlock.GetRow(New clRowIdentifier(RecipientPerson.Key, Recipient.Owner, xtbl.BN.Table), False, False)
                    ElseIf oReportData.Parameter.ContainsAnyOf("10000") Then
                        DataBlock.GetRow(RecipientPerson, False, False)
                    Else
                        Diagnostics.Trace.Assert(False, "unsupported report filter parameter")
                        ArchiveReport = False
                        TraceInfo("SetupArchiveAndDocumentNumber: setting ArchiveReport=false, Recipient-Field not in RE_Parameters")
                    End If
                Else
                    ArchiveReport = False
                    TraceInfo("SetupArchiveAndDocumentNumber: setting ArchiveReport=false, Recipient-Field not in RE_Parameters")
                End If
            End If
            ' Runs after either branch, so a report without a document type loses archiving
            ' whenever the archive manager says it cannot archive.
            If oReportData.BelegTyp = 0 AndAlso Archive IsNot Nothing AndAlso Not Archive.CanArchive Then
                ArchiveReport = False
                TraceInfo("SetupArchiveAndDocumentNumber: setting ArchiveReport=false, No valid Archive-Table")
            End If
        End If

        ' Keeps the caller's suffix so the recipient key is not prepended when it equals that
        ' suffix. Example: Suffix "X", no matching parameter, key "4711" gives "4711_X". With key
        ' "X" it stays "_X", and an empty suffix with key "4711" gives "4711".
        Dim orgSuffix = Suffix

        If Suffix <> "" Then Suffix = "_" & Suffix
        ' Matching works on lowercased substrings and the first hit wins, so a parameter that
        ' mentions both "term" and a transaction gets the term prefix.
        If oReportData.Parameter.ToLower Like "*term*" Then
            Suffix = CurrentCalcTerm.Term & Suffix
        ElseIf oReportData.Parameter.ToLower Like "*currentsolltransaction*" Then
            Suffix = CurrentSollTransaction & Suffix
        ElseIf oReportData.Parameter.ToLower Like "*currenttransaction*" Then
            Suffix = CurrentTransaction & Suffix
        ElseIf Recipient IsNot Nothing AndAlso Not Recipient.Key.Equals(orgSuffix) Then
            Suffix = Recipient.Key & Suffix
        End If

        If Recipient IsNot Nothing AndAlso Recipient.Table IsNot Nothing Then
            ' Leading underscores are trimmed, so report name "R" with Suffix "_X" gives
            ' InternalKey "R_X" instead of "R__X".
            InternalKey = String.Concat(oReportData.Name, "_", Suffix.TrimStart("_"c))

            If ReportData.BelegTyp > 0 Then
                DocumentType = ReportData.BelegTyp
            End If
            ' A date set by the caller is kept, and only a missing one defaults to the last date
            ' of the current calculation term.
            If Not DocumentDate.HasValue Then
                DocumentDate = CurrentCalcTerm.LastDate
            End If

            ' Numbering takes one of two paths: with central events the number is generated
            ' against "7Q" and an archive manager is created on demand, and otherwise a receipt
            ' object is built for the listed recipient tables.
            If Settings.DBProps.UseCentralEvents.Value Then
                If DocumentType.HasValue Then
                    ' The current Documentnumber is passed in and replaced by the returned value,
                    ' which lets an already assigned number flow into generation.
                    Documentnumber = clReceipt.GenerateDocumentNumber(DataBlock, WithBelegNo, DocumentType.Value, Documentnumber, "7Q", InternalKey, DocumentDate.Value, IncrementDocumentNumber)
                    If Archive Is Nothing AndAlso WithBelegNo Then
                        Archive = New clArchiveManager(DataBlock, Recipient)
                    End If
                End If
            ElseIf Not Settings.DBProps.UseCentralEvents.Value AndAlso IsOneOf(Recipient.Table.TableID, "21", "20", "50", "80") Then
                ' The receipt is created for the recipient's table and filled from job state
                ' before a number is generated, so the number can use the receipt's table ID.
                Receipt = clReceipt.Factory(DataBlock, Recipient.Table.TableID)
                Receipt.InternalKey = InternalKey
                Receipt.AssociatedID = Recipient.Key
                ' Falls back to the report's BelegTyp when the job has no explicit document type.
                Receipt.Typ = If(DocumentType.HasValue, DocumentType.Value, ReportData.BelegTyp)
                Receipt.NewNumberAllowed = WithBelegNo
                Receipt.Owner = Recipient.Owner
                If Recipient.TableID = "20" AndAlso Receipt.TableID = "28" Then
                    Receipt.SetField(New clRowData.clFieldData("28680", MakeText(clDataEngine.GetDom(DataBlock, "20610", enDOMFunction.DOMFirst, Recipient, True))))
                End If
                Receipt.Transaction = CurrentTransaction
                Receipt.DocumentDate = DocumentDate
                ' The receipt only gets a number when both type and date are known. The date is
                ' set above whenever a recipient is present.
                If DocumentType.HasValue AndAlso DocumentDate.HasValue Then
                    Documentnumber = clReceipt.GenerateDocumentNumber(DataBlock, WithBelegNo, DocumentType.Value, Documentnumber, Receipt.TableID, InternalKey, DocumentDate.Value, IncrementDocumentNumber)
                    Receipt.DocumentNumber = Documentnumber
                End If
                ' Clearing WithBelegNo for reports without a BelegTyp makes the check further down
                ' skip the empty-number error for them.
                If WithBelegNo AndAlso oReportData.BelegTyp = 0 Then
                    WithBelegNo = False
                End If
            End If

            ' With a positive document type an empty number is an error when a number was
            ' requested. Otherwise the barcode key comes from the archive, or is built as receipt
            ' table, number, "$" and owner. Example: "28", "1005" and owner "A" give "281005$A".
            If DocumentType.HasValue AndAlso DocumentType.Value > 0 Then
                If Settings.DBProps.UseCentralEvents.Value Then
                    If MdTools.IsEmpty(Documentnumber) AndAlso WithBelegNo Then
                        Throw New MimevelException("BelegTyp > 0 but Documentnumber is empty!")
                    Else
                        If MdTools.IsNotEmpty(Documentnumber) Then
                            DMSBarCodeKey = Archive.DMSBarCodeKey
                        End If
                        If Archive IsNot Nothing Then
                            If ReportData IsNot Nothing Then
                                Archive.PrimaryFile.ReportID = oReportData.Identifier.Key
                            End If
                            Archive.PrimaryFile.Designation = InternalKey
                            If String.IsNullOrEmpty(Archive.PrimaryFile.DMSType) Then Archive.PrimaryFile.DMSType = "Beleg"
                        End If
                    End If
                Else
                    If Receipt IsNot Nothing AndAlso WithBelegNo Then
                        If MdTools.IsEmpty(Documentnumber) Then
                            Throw New MimevelException("BelegTyp > 0 but Documentnumber is empty!")
                        Else
                            DMSBarCodeKey = Receipt.TableID & Documentnumber & "$" & Recipient.Owner
                        End If
                    End If
                End If
            Else
                ' Without a document type the archive manager is set up as a report, or as a
                ' portal message for inbox output. Outside the inbox case, values that are already
                ' set are kept and only empty ones are filled.
                If Archive IsNot Nothing Then
                    Archive.MassActionRunID = MassActionRunID
                    If ReportData IsNot Nothing Then
                        Archive.PrimaryFile.ReportID = oReportData.Identifier.Key
                    End If

                    If Output = InboxMessage Then
                        Archive.EventType = "Portalnachricht"
                        Archive.Subject = ReportData.ArchiveSubject
                        Archive.Description = ReportData.EmailBody
                        Archive.StartDate = Date.Today
                    Else
                        If String.IsNullOrEmpty(Archive.EventType) Then Archive.EventType = "Bericht"
                        If String.IsNullOrEmpty(Archive.Subject) Then Archive.Subject = oReportData.Name & " " & Suffix
                        If String.IsNullOrEmpty(Archive.PrimaryFile.DMSType) Then Archive.PrimaryFile.DMSType = oReportData.SubCategory
                    End If
                    ' Init runs only when the archive has not been archived yet, and the barcode
                    ' key is read after it.
                    If ArchiveReport Then
                        If Not Archive.Archived Then Archive.Init()
                        DMSBarCodeKey = Archive.DMSBarCodeKey
                    End If
                ElseIf Archive Is Nothing AndAlso ArchiveReport Then
                    TraceInfo("clPrintJob.Archive is nothing but ArchiveReport=true")
                End If
            End If

            ' For a recipient source in table "7R", a type-8 link is saved and the barcode key is
            ' rebuilt from the link's key and owner. This replaces any key set above.
            If ArchiveReport AndAlso RecipientSource IsNot Nothing AndAlso RecipientSource.TableID = "7R" Then
                Dim l As New clLink
                l.TargetIdentifier = RecipientSource
                l.ConcernIdentifier = Archive.DMSBarCodeSourceIdentifier
                l.Typ = 8
                l.Save(DataBlock)
                DMSBarCodeKey = "C4" & l.Key & "+" & l.Owner
            End If

            If MdTools.IsNotEmpty(DMSBarCodeKey) Then TraceInfo("SetupArchiveAndDocumentNumber: ArchiveReport=true -> DMSBarCodeKey=" & DMSBarCodeKey)

        End If
        ' Order matters: flag 2 is checked after flag 1, so both set ends False, and subreports of
        ' a meta report are forced False. A document number under central events lets UploadFile
        ' switch it back on. Example: flags 3, no meta report, a number and UploadFile True give
        ' True.
        If Archive IsNot Nothing Then
            If IsFlagSet(CInt(oReportData.ArchiveFlags), 1) Then
                Archive.WebPublic = True
            End If
            If IsFlagSet(CInt(oReportData.ArchiveFlags), 2) Then
                Archive.WebPublic = False
            End If

            If CCReportOriginalPrintJob IsNot Nothing Then     'Report aufgrund eines Metareportes generiert -> Subreports nicht ins Webportal
                Archive.WebPublic = False
            End If
            If MdTools.IsNotEmpty(Documentnumber) AndAlso Settings.DBProps.UseCentralEvents.Value Then
                Archive.WebPublic = Archive.WebPublic OrElse UploadFile
            End If
        End If
        ' Set last, so every emptiness check above still sees the real empty value.
        If String.IsNullOrEmpty(Documentnumber) Then
            Documentnumber = "( keine Nummer vergeben )"
        End If

        ' The recipient address row is loaded again at the end, after any person rows loaded
        ' above.
        If RecipientAddress IsNot Nothing Then
            DataBlock.GetRow(RecipientAddress.Identifier, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Uses the pretty file name when one is configured and falls back to the report name through
    ''' Coalesce, then makes the result usable as a file name.
    ''' </summary>
    Protected Function GetFixedArchiveFileNameForReport() As String
        Return FixFilename(Coalesce(ReportData.ArchivePrettyFileName, ReportData.Name))
    End Function

    Protected Function GetFixedArchiveReceiptSubjectForReport() As String
        Return FixFilename(ReportData.Name)
    End Function
    
    ''' <summary>
    ''' Works on the state left by SetupArchiveAndDocumentNumber. ArchiveFileName is reset first so
    ''' it stays empty when nothing gets archived.
    ''' </summary>
    Friend Sub WorkerArchiveReport()
        ArchiveFileName = ""
        If ArchiveReport Then
            ArchiveFileDesignation = GetFixedArchiveFileNameForReport()

            ' The receipt version is exported as PDF whatever EServiceExportFormat says. It is
            ' then stored through central events, as a database BLOB, or as a file at the receipt
            ' path.
            If ReportData.BelegTyp > 0 Then 'Belegversion
                Dim enExportFormat As mdReport.enExportFormat = mdReport.enExportFormat.PDF  'Belegversion immer als PDF archivieren  
                Dim SuffixX As String = GetExportSuffix(enExportFormat, ReportData.ReportType)

                Dim Subject = GetFixedArchiveReceiptSubjectForReport() & " " & Suffix

                If Settings.DBProps.UseCentralEvents.Value Then
                    If Archive Is Nothing Then Throw New MimevelException("No archive for print with receiptnumber set")
                    ' Looks for files of this recipient whose field "7Q813" equals InternalKey,
                    ' which finds earlier prints of the same receipt.
                    Dim obQuery As clSQLQueryNew = clEventReference.GetQueryForFill(Recipient, Nothing, clEventReference.enFilesSelect.All)
                    obQuery.Where.AddSimplePart("7Q813", InternalKey)
                    Dim oFilesList As List(Of clRowData) = obQuery.GetHierarchicalRowDataList(DataBlock)
                    ' A found earlier file is marked obsolete and archived under its own manager.
                    ' A clone with a new counter value then becomes the primary file, so the old
                    ' version stays stored as obsolete.
                    If oFilesList IsNot Nothing AndAlso oFilesList.Count > 0 Then
                        Dim orow = oFilesList.First

                        If orow IsNot Nothing Then
                            Archive = New clArchiveManager(DataBlock, CType(orow, clRowIdentifier))
                            Archive.PrimaryFile.Obsolete = True
                            Archive.Archive(PublishDate)

                            Archive.PrimaryFile = New clFile(DataBlock, Archive.PrimaryFile.Row.CloneForAddNew(FI.Table.GetCounterValue(DataBlock)))
                            Archive.PrimaryFile.Obsolete = False
                        End If
                    End If
                    Archive.EventType = "Beleg"
                    ' The name is built from both suffixes, the number, InternalKey and the file
                    ' identifier. ExportReport returns the path actually written, which replaces
                    ' the planned name.
                    ArchiveFileName = clReceipt.GetFileName(Suffix, SuffixX, Documentnumber, InternalKey, Archive.PrimaryFile.Identifier)
                    ArchiveFileName = ExportReport(Report, enExportFormat, ArchiveFileName, mdReport.enExportIntention.Printing, "")
                    Archive.PrimaryFile.File = MakeReceiptPath(ArchiveFileName)
                    If IsEmpty(Archive.PrimaryFile.Designation) Then
                        Archive.PrimaryFile.Designation = ArchiveFileDesignation
                    End If
                    Archive.Subject = Subject
                    Archive.PrimaryFile.DocumentType = ReportData.BelegTyp
                    Archive.PrimaryFile.DocumentNr = Documentnumber
                    Archive.PrimaryFile.SequenceID = InternalKey
                    If CurrentTransaction > 0 Then Archive.PrimaryFile.Transaction = CurrentTransaction
                    ' DocumentDate was given a value during setup whenever a recipient exists.
                    Archive.StartDate = DocumentDate.Value
                    Archive.Archive(PublishDate)
                ElseIf Settings.DBProps.StoreReceiptsInDatabase.Value Then
                    ' In database mode the report goes to a temporary file whose content is loaded
                    ' into the receipt's BLOB before saving.
                    ArchiveFileName = GetTemporaryFileName(SuffixX, False, "", "").BuildUp()
                    ArchiveFileName = ExportReport(Report, enExportFormat, ArchiveFileName, mdReport.enExportIntention.Printing, "")

                    Receipt.Subject = Subject
                    Receipt.BLOB.LoadFile(ArchiveFileName)
                    Receipt.PublishDate = PublishDate
                    Receipt.Save()
                Else
                    ' In file mode the receipt names the file itself and stores the
                    ' receipt-relative path.
                    ArchiveFileName = Receipt.GetFileName(Suffix, SuffixX)
                    ArchiveFileName = ExportReport(Report, enExportFormat, ArchiveFileName, mdReport.enExportIntention.Printing, "")

                    Receipt.Subject = Subject
                    Receipt.Datei = MakeReceiptPath(ArchiveFileName)
                    Receipt.PublishDate = PublishDate
                    Receipt.Save()
                End If
            Else
                ' A portal message needs an archive with an ID. For an IEmailReport, the
                ' translated subject and body get their placeholders filled before archiving.
                If Output = InboxMessage Then
                    If Archive IsNot Nothing AndAlso Archive.ID IsNot Nothing Then
                        Archive.EventType = "Portalnachricht"
                        If TypeOf Report Is IEmailReport Then
                            Dim rep = DirectCast(Report, IEmailReport)
                            Initi18nData()
                            Dim txt = GetTranslationText(mColi18nArchivSubject, Archive.Subject)
                            Archive.Subject = rep.FillPlaceholders(txt)
                            txt = GetTranslationText(mColi18nArchivEMailBody, Archive.Description)
                            Archive.Description = rep.FillPlaceholders(txt)
                        End If
                        Archive.Archive(PublishDate)
                        ' The list-changed notification uses the event class that matches the
                        ' central-events setting.
                        If Settings.DBProps.UseCentralEvents.Value Then
                            clNotificationBroker.Notify(clEvent_New.cstrListChanged, "NewItem", Archive, Archive.Identifier.TableID, Archive.ID)
                        Else
                            clNotificationBroker.Notify(clEvent.cstrListChanged, "NewItem", Archive, Archive.Identifier.TableID, Archive.ID)
                        End If
                    End If
                Else
                    ' Ordinary reports use the e-service export format and are archived only when
                    ' the archive already has an ID.
                    Dim enExportFormat As mdReport.enExportFormat = ReportData.EServiceExportFormat
                    Dim SuffixX As String = GetExportSuffix(enExportFormat, ReportData.ReportType)

                    If Archive IsNot Nothing AndAlso Archive.ID IsNot Nothing Then
                        Dim ArchiveFileNameX = Archive.GetFileName(ArchiveFileDesignation & "_" & Suffix, SuffixX)
                        ' For MAIL format nothing is exported here, and the planned file name is
                        ' just recorded.
                        If enExportFormat <> mdReport.enExportFormat.MAIL Then
                            ArchiveFileName = ExportReport(Report, enExportFormat, ArchiveFileNameX, mdReport.enExportIntention.Archiving, "")
                            Archive.PrimaryFile.File = MakeArchivePath(ArchiveFileName)
                            If IsEmpty(Archive.PrimaryFile.Designation) Then
                                Archive.PrimaryFile.Designation = ArchiveFileDesignation
                            End If
                            Archive.Archive(PublishDate)
                            ' An editable copy is kept only when the setting is on, outside mass
                            ' actions, for re-editable reports that are not part of a parent
                            ' metafile.
                            If Settings.DBProps.ArchiveKeepAdditionalEditableDocument.Value AndAlso
                                    String.IsNullOrEmpty(MassActionRunID) AndAlso TypeOf Report Is mdReport.IReEditableDocument AndAlso ParentMetafileReport Is Nothing Then
                                SaveEditableDocument(ArchiveFileName & ".editable")
                            End If
                            If Settings.DBProps.UseCentralEvents.Value Then
                                clNotificationBroker.Notify(clEvent_New.cstrListChanged, "NewItem", Archive, Archive.Identifier.TableID, Archive.ID)
                            Else
                                clNotificationBroker.Notify(clEvent.cstrListChanged, "NewItem", Archive, Archive.Identifier.TableID, Archive.ID)
                            End If
                        Else
                            ArchiveFileName = ArchiveFileNameX 'als Email wird direkt im Outbox-Verzeichnis archiviert
                        End If
                    End If
                End If
            End If
        Else
            ' Even when the job itself is not archived, a meta report still archives its
            ' subreports.
            If TypeOf Report Is clMetaReport Then
                Dim enExportFormat As mdReport.enExportFormat = ReportData.EServiceExportFormat
                CType(Report, clMetaReport).ArchiveSubReports()
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Clears the archive, barcode key and file name and sets the new recipient, then reruns setup
    ''' with the job's ReportData so the next recipient gets its own archive and number.
    ''' </summary>
    Public Sub PrepareForMassReportArchiving(ByVal ridNewRecipient As clRowIdentifier)
        Archive = Nothing
        Recipient = ridNewRecipient
        DMSBarCodeKey = Nothing
        ArchiveFileName = Nothing
        Dim SuffixLocal = Suffix
        SetupArchiveAndDocumentNumber()
    End Sub
End Class
