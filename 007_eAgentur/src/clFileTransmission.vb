' Represents one stored report transmission row and moves it through approval, submission,
' revocation, correction and feedback evaluation for several reporting channels. The File property
' resolves the clFile that DocumentPath points to, and FilePath, FileName and FileType read and
' write through that object, so Save persists the row and then its file. Submit dispatches on Type
' to a channel routine (Bbk, Elster, DIP or Bafin). Responses end up in History.
' ValidateResponseFile reads them back, GetErrors sorts their codes into errors, hints and
' processing hints, and CheckTransmissionStatus turns those counts into the status list behind
' TransmissionStatuses and HaveHistory.
Imports System.ComponentModel
Imports System.Text
Imports eAgentur.Meldewesen.mdReporting
Imports ICSharpCode.SharpZipLib
Imports mimevel

<TableID("C6")>
Partial Public Class clFileTransmission
	Inherits clRowObjectsBase

#Region "Public Enums"

    ''' <summary>
    ''' Channel of a transmission; Submit, ArchiveReport and GetErrors switch on these values. The
    ''' Description text also serves as the DIP procedure name in GetDIPSettings, e.g. enELMADAC6
    ''' sends "DAC 6".
    ''' </summary>
    Public Enum enTransmissionType
        <Description("Unbekannt")>
        enUnknown = -1

        <Description("FSAK")>
        enELMAFSAK = 5

        <Description("DAC 6")>
        enELMADAC6 = 6

        <Description("CRS")>
        enELMACRS = 10

        <Description("FATCA")>
        enELMAFATCA = 15

        <Description("AIFMD")>
        enAIFMD = 21

        <Description("InVV")>
        enBbkInvv = 30

        <Description("AWS")>
        enBbKAWS = 40

        <Description("BBk-AWZEL")>
        enBbkAWZEL = 50

        <Description("BBK-AUSWI")>
        enBbkAUSWI = 55

        <Description("FEIN")>
        enFOFEIN = 60

        <Description("Informationsregister")>
        enBaFinInfoReg = 70
    End Enum

    ''' <summary>
    ''' Status values collected by CheckTransmissionStatus; TransmissionStatusText joins their
    ''' Description strings for display. Several values can be present at once, e.g. enProcessed
    ''' together with enWithHints.
    ''' </summary>
    Public Enum enTransmissionStatus
        <Description("Unbekannt")>
        enUnknown = -1

        <Description("Nicht Übermittelt")>
        enNotTransmitted = 5

        <Description("Übermittelt")>
        enTransmitted = 10

        <Description("Eingegangen")>
        enReceived = 15

        <Description("Mit Fehlern verarbeitet")>
        enWithError = 20

        <Description("Mit Hinweisen verarbeitet")>
        enWithHints = 21

        <Description("Verarbeitet")>
        enProcessed = 30

        <Description("Verarbeitet durch IRS")>
        enProcessedIRS = 31
    End Enum

#End Region

    ''' <summary>
    ''' Cache behind File. It is reused only while its SequenceID still equals DocumentPath, so
    ''' changing DocumentPath makes the next access reload.
    ''' </summary>
    Private mFile As clFile

#Region "Constructors"

    ''' <summary>
    ''' Constructors only forward to clRowObjectsBase; a row can be built empty, for a data block,
    ''' from loaded row data or from an identifier.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Datablock As clDataBlock)
        MyBase.New(Datablock)
    End Sub

    Public Sub New(ByVal Datablock As clDataBlock, ByVal oRowData As clRowData)
        MyBase.New(Datablock, oRowData)
    End Sub

    Public Sub New(Datablock As clDataBlock, ByVal oRowIdentifier As clRowIdentifier)
        MyBase.New(Datablock, oRowIdentifier)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Properties tagged with FieldID correspond to columns of the table named by TableID; those
    ''' marked NoColumn are derived and read through other objects.
    ''' </summary>
    <FieldID("C6621")>
    Public Property Produkt As String

    <FieldID("C6500")>
    Public Property MeldungsTyp As String

    <FieldID("C66Q0")>
    Public Property MeldungsID As String

    <FieldID("C66Q3")>
    Public Property MeldungsKopfID As String

    ''' <summary>
    ''' Type selects the submission routine in Submit and the report prefix in ArchiveReport;
    ''' enUnknown makes ArchiveReport throw.
    ''' </summary>
    <FieldID("C6800")>
    Public Property Type As enTransmissionType

    ''' <summary>
    ''' Holds the clFile SequenceID, not a filesystem path; File resolves it through
    ''' clFile.GetFileBySequenceID.
    ''' </summary>
    <FieldID("C6801")>
    Public Property DocumentPath As String

    <FieldID("C6690")>
    Public Property ReportID As String

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property [File] As clFile
        Get
            ' Reloads when nothing is cached or DocumentPath has changed since the last lookup.
            ' Both branches fetch by the current DocumentPath; the empty branch also writes the
            ' returned file's SequenceID back into DocumentPath, so the next access finds a match
            ' and uses the cache.
            If mFile Is Nothing OrElse mFile.SequenceID <> DocumentPath Then
                Dim oFile As clFile = Nothing

                If IsEmpty(DocumentPath) Then
                    oFile = clFile.GetFileBySequenceID(DataBlock, DocumentPath)
                    DocumentPath = oFile.SequenceID
                Else
                    oFile = clFile.GetFileBySequenceID(DataBlock, DocumentPath)
                End If

                mFile = oFile
            End If

            Return mFile
        End Get
    End Property

    Property FilePath As String
        Get
            Return File.File
        End Get
        Set(value As String)
            File.File = value
        End Set
    End Property

    <mdColumnStyle.NoColumn>
    Public Property FileDesignation As String
        Get
            Return File.Designation
        End Get
        Set(value As String)
            File.Designation = value
        End Set
    End Property

    ''' <summary>
    ''' The getter joins designation and type, e.g. designation "report" and type "xml" give
    ''' "report.xml". The setter only moves the name without extension into FileDesignation and
    ''' leaves FileType unchanged, so setting "report.pdf" on an xml file reads back as
    ''' "report.xml".
    ''' </summary>
    Public Property FileName As String
        Get
            Return FileDesignation & "." & FileType
        End Get
        Set(value As String)
            FileDesignation = System.IO.Path.GetFileNameWithoutExtension(value)
        End Set
    End Property

    <mdColumnStyle.NoColumn>
    Public Property FileType As String
        Get
            Return [File].FileType
        End Get
        Set(value As String)
            [File].FileType = value
        End Set
    End Property

    ''' <summary>
    ''' Icon cache for HaveHistory; it is computed on first access and not recomputed for this
    ''' instance, so later History changes do not alter it.
    ''' </summary>
    Dim mIcon As Image = Nothing

    ''' <summary>
    ''' Picks one of three icons from History and TransmissionStatuses and tags it "error",
    ''' "correct" or "empty", so callers can tell the states apart without comparing images. Error
    ''' and hint statuses both count as "error".
    ''' </summary>
    Public ReadOnly Property HaveHistory As Image
        Get
            If mIcon Is Nothing Then
                If IsNotEmpty(History) Then
                    If TransmissionStatuses.Contains(enTransmissionStatus.enWithError) OrElse TransmissionStatuses.Contains(enTransmissionStatus.enWithHints) Then
                        mIcon = mimevel.res.Icons.meldungnachrichtfehler_16
                        mIcon.Tag = "error"
                    Else
                        mIcon = mimevel.res.Icons.meldungnachricht_16
                        mIcon.Tag = "correct"
                    End If
                Else
                    mIcon = mimevel.res.Icons.meldungnachricht2_16
                    mIcon.Tag = "empty"
                End If
            End If

            Return mIcon
        End Get
    End Property

    ''' <summary>
    ''' Filled by CheckTransmissionStatus; it stays empty when ValidateResponseFile returns before
    ''' that step (no openable history, unknown reporting type or non-XML history).
    ''' </summary>
    Dim mColTransmissionStatus As New List(Of enTransmissionStatus)
    ''' <summary>
    ''' Guards TransmissionStatuses so the response file is parsed at most once per instance.
    ''' </summary>
    Dim mbValidated As Boolean = False

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property TransmissionStatuses As List(Of enTransmissionStatus)
        Get
            ' The flag is set even when validation produced nothing or failed inside its own
            ' handler; a fresh evaluation needs a new instance.
            If Not mbValidated Then
                ValidateResponseFile()
            End If

            mbValidated = True
            Return mColTransmissionStatus
        End Get
    End Property

    ''' <summary>
    ''' Joins status descriptions with " | ", e.g. enProcessed plus enWithHints gives "Verarbeitet |
    ''' Mit Hinweisen verarbeitet". The completion sentence is added only when enTransmitted is
    ''' present and neither the error status nor the hint status is.
    ''' </summary>
    Public ReadOnly Property TransmissionStatusText As String
        Get
            Dim colResult As New List(Of String)

            TransmissionStatuses.ForEach(Sub(enStatus As enTransmissionStatus)
                                             colResult.Add(GetDescription(enStatus))
                                         End Sub)

            If TransmissionStatuses.Contains(enTransmissionStatus.enTransmitted) AndAlso Not TransmissionStatuses.Contains(enTransmissionStatus.enWithError) AndAlso Not TransmissionStatuses.Contains(enTransmissionStatus.enWithHints) Then
                colResult.Add(_T("Verarbeitung ohne Fehler abgeschlossen"))
            End If

            Return String.Join(" | ", colResult)
        End Get
    End Property

    <mdColumnStyle.NoColumn>
    Public ReadOnly Property SubmissionTypeText As String
        Get
            ' The enum is looked up by its full type name as a string, so this text must follow
            ' the name and namespace of enSubmissionType.
            Return mdTools.GetEnumDescription("eAgentur.Meldewesen.mdReporting.enSubmissionType", SubmissionType)
        End Get
    End Property

    <FieldID("C66C6")>
    Public Property ParentID As String

    ''' <summary>
    ''' Holds a response-file path, a clFile SequenceID (set by SetFeedbackDIP), a PDF path (set by
    ''' SubmitElster) or, for rows made by CreateReport, a "Typ=...,Mandator=..." text. Readers such
    ''' as CanOpenHistory and ValidateResponseFile try both the path and the SequenceID reading.
    ''' </summary>
    <FieldID("C6802")>
    Public Property History As String

    ''' <summary>
    ''' Any non-empty value blocks CanApprove and CanSubmit; AddHistoryResult appends parsed errors
    ''' here.
    ''' </summary>
    <FieldID("C6803")>
    Public Property Errortext As String

    <FieldID("C6903")>
    Public Property Created As Date?

    <FieldID("C6904")>
    Public Property CreatedBy As String

    <FieldID("C6804")>
    Public Property Submitted As Date?

    <FieldID("C6805")>
    Public Property SubmittedBy As String

    <FieldID("C6806")>
    Public Property Invalidated As Date?

    <FieldID("C6807")>
    Public Property InvalidatedBy As String

    <FieldID("C6910")>
    Public Property Approved As Date?

    <FieldID("C6911")>
    Public Property ApprovedBy As String

    <FieldID("C6808")>
    Public Property SubmissionType As mdReporting.enSubmissionType

    ''' <summary>
    ''' DocumentData and ErrorData carry no FieldID; WriteFile writes DocumentData to storage as
    ''' UTF-8.
    ''' </summary>
    Public Property DocumentData As String
    Public Property ErrorData As String

#End Region

#Region "Functions"

    Public Overrides Sub SetDefaults()
        MyBase.SetDefaults()

        ' Set after the base defaults so it overrides whatever the base assigns.
        FillCalculatedFields = True
    End Sub

    ''' <summary>
    ''' Saves the row first, then the linked file in the same data block; reading [File] here loads
    ''' it if it is not yet cached.
    ''' </summary>
    Public Overrides Function Save() As String
        Dim strResult = MyBase.Save()

        If [File] IsNot Nothing Then
            [File].Save(DataBlock)
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Approval is allowed only for a fresh row: not yet approved, submitted or invalidated, and
    ''' with no recorded errors.
    ''' </summary>
    Public Function CanApprove() As Boolean
        If Approved.HasValue Then
            Return False
        End If
        If Submitted.HasValue Then
            Return False
        End If
        If Invalidated.HasValue Then
            Return False
        End If
        If IsNotEmpty(Errortext) Then
            Return False
        End If
        Return True
    End Function

    Public Function Approve() As Boolean
        If CanApprove() = False Then
            Return False
        End If

        ' Stamps approval with local time and the current user, then saves at once. The returned
        ' Boolean reflects only the guard; the string returned by Save is ignored.
        Approved = Now
        ApprovedBy = User.UserID

        Save()

        Return True
    End Function

    ''' <summary>
    ''' Invalidated rows cannot be shown, whatever the file name.
    ''' </summary>
    Public Function CanShow() As Boolean
        If Invalidated.HasValue Then
            Return False
        End If
        Return (IsNotEmpty(FileName))
    End Function

    ''' <summary>
    ''' Submission needs a prior approval plus the same clean state as CanApprove, so the order is
    ''' Approve, then Submit.
    ''' </summary>
    Public Function CanSubmit() As Boolean
        If Approved.HasValue = False Then
            Return False
        End If
        If Submitted.HasValue Then
            Return False
        End If
        If Invalidated.HasValue Then
            Return False
        End If
        If IsNotEmpty(Errortext) Then
            Return False
        End If
        Return True
    End Function

    Public Function Submit(ByRef strError As String) As Boolean
        ' The location message and early exit happen only when the file name is empty and the path
        ' does not exist; otherwise the channel routine below decides.
        If IsEmpty(FileName) AndAlso Not FileExist(FilePath) Then
            If Settings.DBProps.DefaultArchiveStorage.Value = "S3" OrElse FilePath.StartsWith("s3://") Then
                If Settings.DBProps.ArchivePathS3.StringValue.StartsWithCI("s3://") Then
                    ShowInfo(_T("Die Datei konnte nicht gefunden werden."))
                Else
                    ShowInfo(_TF("Die Datei konnte nicht gefunden werden. Bitte überprüfen Sie, ob die Datei noch im Verzeichnis " & vbNewLine & "{0}" & vbNewLine & "vorhanden ist.", Settings.DBProps.ExportPath.FixedPathValue & "Meldungen\"))
                End If
            Else
                ShowInfo(_TF("Die Datei konnte nicht gefunden werden. Bitte überprüfen Sie, ob die Datei noch im Verzeichnis " & vbNewLine & "{0}" & vbNewLine & "vorhanden ist.", Settings.DBProps.ExportPath.FixedPathValue & "Meldungen\"))
            End If

            Return False
        End If

        ' Maps each channel to its upload routine, with DAC6 going through DIP like the other ELMA
        ' types; enUnknown and enBaFinInfoReg fall through and return False.
        Select Case Type
            Case enTransmissionType.enBbkInvv, enTransmissionType.enBbKAWS, enTransmissionType.enBbkAWZEL, enTransmissionType.enBbkAUSWI
                Return SubmitBbk(strError)
            Case enTransmissionType.enFOFEIN
                Return SubmitElster()
            Case enTransmissionType.enELMAFSAK, enTransmissionType.enELMACRS, enTransmissionType.enELMAFATCA, enTransmissionType.enELMADAC6
                Return SubmitDIP()
            Case enTransmissionType.enAIFMD
                Return SubmitBafin(strError)
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Looks for a file row whose 7Q813 equals History. The result is True when History is
    ''' non-empty and either History itself or that file row's path exists.
    ''' </summary>
    Public Function CanOpenHistory() As Boolean
        Dim oSQL As New clSQLQueryNew(xtbl.FI.Table)
        oSQL.Where.AddSimplePart("7Q813", History)
        Dim oFile As New clFile
        If oSQL.GetFirstRowData(DataBlock) IsNot Nothing Then
            oFile = New clFile(DataBlock, oSQL.GetFirstRowData(DataBlock))
        End If
        Return (IsNotEmpty(History) AndAlso (FileExist(FixPath(History)) OrElse FileExist(FixPath(oFile.File))))
    End Function

    ''' <summary>
    ''' Invalidation is possible until submission; once a row is approved, only the approving user
    ''' may invalidate it.
    ''' </summary>
    Public Function CanInvalidate() As Boolean
        If Submitted.HasValue Then
            Return False
        End If
        If Invalidated.HasValue Then
            Return False
        End If
        If Approved.HasValue AndAlso ApprovedBy <> User.UserID Then
            Return False
        End If
        Return True
    End Function

    Public Function Invalidate() As Boolean
        If CanInvalidate = False Then
            Return False
        End If

        ' Same pattern as Approve: guard, stamp time and user, then save.
        Invalidated = Now
        InvalidatedBy = User.UserID

        Save()
        Return True
    End Function

    ''' <summary>
    ''' Revocation needs a submitted, not invalidated row and is refused for enBbkInvv; CreateRevoke
    ''' further limits it to FSAK, FATCA and CRS.
    ''' </summary>
    Public Function CanRevoke() As Boolean
        If Invalidated.HasValue Then
            Return False
        End If
        If Type = enTransmissionType.enBbkInvv Then
            Return False
        End If
        Return Submitted.HasValue
    End Function

    Public Function CreateRevoke() As Boolean
        If Not CanRevoke() Then
            Return False
        End If

        ' A stored source file that exists is required before a revocation file is generated.
        If IsEmpty(FilePath) OrElse Not FileExist(FilePath) Then
            Return False
        End If

        ' Each case passes its reporting-type key to RevokeElma. Other types that pass CanRevoke,
        ' such as DAC6 or AWS, reach the final line and return False.
        Dim strType As String = ""
        Select Case Type
            Case enTransmissionType.enELMAFSAK
                strType = "BZSt_FSAK"
                Return RevokeElma(strType)

            Case enTransmissionType.enELMAFATCA
                strType = "BZSt_FATCA"
                Return RevokeElma(strType)

            Case enTransmissionType.enELMACRS
                strType = "BZSt_CRS"
                Return RevokeElma(strType)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Patches are offered only for submitted FATCA rows.
    ''' </summary>
    Public Function CanPatch() As Boolean
        If Invalidated.HasValue Then
            Return False
        End If

        If Submitted.HasValue Then
            Select Case Type
                Case enTransmissionType.enELMAFATCA
                    Return True
            End Select
        End If

        Return False
    End Function

    Public Function CreatePatch() As Boolean
        If Not CanPatch() Then
            Return False
        End If

        Select Case Type
            Case enTransmissionType.enELMAFATCA
                Return PatchElma("BZSt_FATCA")
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Corrections are offered only for submitted CRS and FATCA rows.
    ''' </summary>
    Public Function CanCorrect() As Boolean
        If Invalidated.HasValue Then
            Return False
        End If

        If Submitted.HasValue Then
            Select Case Type
                Case enTransmissionType.enELMACRS, enTransmissionType.enELMAFATCA
                    Return True
            End Select
        End If

        Return False
    End Function

    Public Function CreateCorrection() As Boolean
        If Not CanCorrect() Then
            Return False
        End If

        Select Case Type
            Case enTransmissionType.enELMACRS
                Return CorrectElma("BZSt_CRS")
            Case enTransmissionType.enELMAFATCA
                Return CorrectElma("BZSt_FATCA")
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Delete messages are offered only for submitted CRS rows.
    ''' </summary>
    Public Function CanDelete() As Boolean
        If Invalidated.HasValue Then
            Return False
        End If

        If Submitted.HasValue Then
            Select Case Type
                Case enTransmissionType.enELMACRS
                    Return True
            End Select
        End If

        Return False
    End Function

    Public Function CreateDelete() As Boolean
        If Not CanDelete() Then
            Return False
        End If

        Select Case Type
            Case enTransmissionType.enELMACRS
                Return DeleteElma("BZSt_CRS")
        End Select
        Return False
    End Function

    Private Function SubmitElster() As Boolean
        ' Returns False with a trace when archive storage is not a real filesystem; the steps
        ' below work with direct file paths.
        If Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then
            mdTracer.Trace("FEIN S3 not implemented yet")
            Return False
        End If

        Dim riKey As clRowIdentifier
        riKey = GetIssuerKey()

        Dim oElster As New clElsterSession(DataBlock, riKey)

        ' Expects the PDF beside the XML, e.g. "out\meldung.xml" becomes "out\meldung.pdf"; every
        ' ".xml" occurrence in the path is replaced.
        Dim strPDFPath As String = FixPath(FilePath).Replace(".xml", ".pdf")
        ' The Meldungstyp comes from the plan of the FEIN file loaded from the ML row given by
        ' MeldungsID, so MeldungsID must point at an existing ML row.
        Dim strMeldungstyp As String = (New clTaxDeclarationFEIN.clFEINFile(DataBlock, DataBlock.QueryRow(New clRowIdentifier(MeldungsID, xtbl.ML.Table), False))).Plan.MeldungsTyp

        ' Validation runs first and its response is only traced; the upload follows whatever that
        ' response says.
        Dim oResult = oElster.ValidateFile(FixPath(FilePath), strMeldungstyp)
        mdTracer.Trace(MakeText(oResult.ValidateResponse))
        Dim oResult2 = oElster.UploadFile(FixPath(FilePath), strMeldungstyp, strPDFPath)
        mdTracer.Trace(MakeText(oResult2.UploadResponse))

        ' Submitted is stamped once the upload call returns, whatever its response contains.
        Submitted = Now
        SubmittedBy = User.UserID

        ' If the PDF was produced, it becomes the History entry and is opened through the shell;
        ' otherwise History keeps its previous value.
        If IO.File.Exists(strPDFPath) Then
            History = strPDFPath
            ShellExecute("OPEN", strPDFPath)
        Else
            mdTracer.Trace($"PDF File: {strPDFPath} does not exist")
        End If

        Save()

        Return True
    End Function

    ''' <summary>
    ''' RevokeElma, CorrectElma, PatchElma and DeleteElma share one pattern. clReporting.CreateDatei
    ''' creates a follow-up file for this row with a numeric code (100, 50, 60 or 150), and a
    ''' non-empty returned ID counts as success. Only revocation also invalidates this row.
    ''' </summary>
    Private Function RevokeElma(strReportingType As String) As Boolean
        Dim strID As String = clReporting.CreateDatei(DataBlock, Identifier, strReportingType, 100)

        If IsNotEmpty(strID) Then
            ' Marking the original invalidated makes CanRevoke, CanPatch, CanCorrect and CanDelete
            ' all return False afterwards.
            Invalidated = Now
            InvalidatedBy = User.UserID

            Save()

            Return True
        End If

        Return False
    End Function

    Private Function CorrectElma(strReportingType As String) As Boolean
        Dim strID As String = clReporting.CreateDatei(DataBlock, Identifier, strReportingType, 50)

        If IsNotEmpty(strID) Then
            ' Saves this row even though no field of it changed here; the new file itself comes
            ' from CreateDatei.
            Save()

            Return True
        End If

        Return False
    End Function

    Private Function PatchElma(strReportingType As String) As Boolean
        Dim strID As String = clReporting.CreateDatei(DataBlock, Identifier, strReportingType, 60)

        If IsNotEmpty(strID) Then
            Save()

            Return True
        End If

        Return False
    End Function

    Private Function DeleteElma(strReportingType As String) As Boolean
        Dim strID As String = clReporting.CreateDatei(DataBlock, Identifier, strReportingType, 150)

        If IsNotEmpty(strID) Then
            Save()

            Return True
        End If

        Return False
    End Function

    Public Sub CreateElmaEvents(oType As enTransmissionType)
        ' Creates one archive event per reporting row of this transmission for FATCA, CRS and
        ' FSAK; other types do nothing.
        If oType.IsAnyOf({enTransmissionType.enELMAFATCA, enTransmissionType.enELMACRS, enTransmissionType.enELMAFSAK}) Then
            Try
                ' Meldungskopf Daten lesen
                Dim sqlBasic As New clSQLQueryNew()
                ' Pulls all fields of five tables in one query, limited to rows whose C6000
                ' matches this row's C6000 and whose Q6001 is true.
                sqlBasic.Fields.AddRange(xtbl.ML.Table.Fields)
                sqlBasic.Fields.AddRange(xtbl.MD.Table.Fields)
                sqlBasic.Fields.AddRange(xtbl.DU.Table.Fields)
                sqlBasic.Fields.AddRange(xtbl.MK.Table.Fields)
                sqlBasic.Fields.AddRange(xtbl.MS.Table.Fields)
                sqlBasic.Where.AddSimplePart("C6000", GetFieldData("C6000"))
                sqlBasic.Where.AddSimplePart("Q6001", True)
                Dim rdMeldungen As List(Of clRowData) = sqlBasic.GetRowDataList(DataBlock)

                ' Subject and details are built per type. Rows with a non-empty C66C6 are
                ' described as Stornomeldung, showing only their ID and that predecessor.
                For Each rdMeldung In rdMeldungen
                    Dim riMeldungsPerson As clRowIdentifier = Nothing
                    Dim strSubject As String = ""
                    Dim strDetails As String = ""

                    Select Case oType
                        Case enTransmissionType.enELMAFSAK
                            ' FSAK rows without Q46B0 have no person to attach the event to and
                            ' are skipped.
                            If rdMeldung.FieldData("Q46B0").Empty Then
                                Continue For
                            End If
                            ' FSAK attaches to the AD row keyed by Q46B0; CRS and FATCA build a
                            ' three-part identifier from their account field, Q0500 and "20".
                            riMeldungsPerson = New clRowIdentifier(rdMeldung.FieldData("Q46B0").ValueString, xtbl.AD.Table)
                            If IsNotEmpty(rdMeldung.FieldData("C66C6").ValueString) Then
                                strSubject = $"FSAK Stornomeldung zur Periode {rdMeldung.FieldData("Q3800").ValueString}"
                                strDetails = $"Meldungsinformationen: StornomeldungsID: {rdMeldung.FieldData("Q0000").ValueString}; Vorgänger: {rdMeldung.FieldData("C66C6").ValueString}"
                            Else
                                strSubject = $"FSAK Meldung zur Periode {rdMeldung.FieldData("Q3800").ValueString}"
                                strDetails = $"Meldungsinformationen: MeldungsID: {rdMeldung.FieldData("Q0000").ValueString}; Adressnummer: {riMeldungsPerson.Key}; Steuernummer: {rdMeldung.FieldData("Q6002").ValueString}; Steuerland: {rdMeldung.FieldData("Q6003").ValueString}; Wert: {rdMeldung.FieldData("Q4802").ValueString} €"
                            End If

                        Case enTransmissionType.enELMACRS
                            riMeldungsPerson = New clRowIdentifier(rdMeldung.FieldData("Q4114").ValueString, rdMeldung.FieldData("Q0500").ValueString, "20")
                            If IsNotEmpty(rdMeldung.FieldData("C66C6").ValueString) Then
                                strSubject = $"CRS Stornomeldung zur Periode {rdMeldung.FieldData("Q3800").ValueString}"
                                strDetails = $"Meldungsinformationen: StornomeldungsID: {rdMeldung.FieldData("Q0000").ValueString}; Vorgänger: {rdMeldung.FieldData("C66C6").ValueString}"
                                If Not rdMeldung.FieldData("Q6007").Empty Then
                                    ' Both CRS branches add the organisation holder type and its
                                    ' lookup description on a new line when Q6007 is set.
                                    strDetails = $"{strDetails}{vbNewLine}Typ Organisation: {rdMeldung.FieldData("Q6007").ValueString} {mdGlobals.LookupList.GetDescription("CRSOrganisationHolderType", MakeText(rdMeldung.FieldData("Q6007").ValueString))}"
                                End If
                            Else
                                strSubject = $"CRS Meldung zur Periode {rdMeldung.FieldData("Q3800").ValueString}"
                                strDetails = $"Meldungsinformationen: MeldungsID: {rdMeldung.FieldData("Q0000").ValueString}; Kontonummer: {rdMeldung.FieldData("Q4114").ValueString}; Steuernummer: {rdMeldung.FieldData("Q6002").ValueString}; Steuerland: {rdMeldung.FieldData("Q6003").ValueString}; Wert: {rdMeldung.FieldData("Q4118").ValueString} {rdMeldung.FieldData("Q4119").ValueString}; Dividenden: {rdMeldung.FieldData("Q4120").ValueString}; Zinsen: {rdMeldung.FieldData("Q4121").ValueString}; andere Erträge: {rdMeldung.FieldData("Q4122").ValueString}; " & $"Rückzahlung: {rdMeldung.FieldData("Q4123").ValueString}"
                                If Not rdMeldung.FieldData("Q6007").Empty Then
                                    strDetails = $"{strDetails}{vbNewLine}Typ Organisation: {rdMeldung.FieldData("Q6007").ValueString} {mdGlobals.LookupList.GetDescription("CRSOrganisationHolderType", MakeText(rdMeldung.FieldData("Q6007").ValueString))}"
                                End If
                            End If

                        Case enTransmissionType.enELMAFATCA
                            riMeldungsPerson = New clRowIdentifier(rdMeldung.FieldData("Q4204").ValueString, rdMeldung.FieldData("Q0500").ValueString, "20")
                            If IsNotEmpty(rdMeldung.FieldData("C66C6").ValueString) Then
                                strSubject = $"FATCA Stornomeldung zur Periode {rdMeldung.FieldData("Q3800").ValueString}"
                                strDetails = $"Meldungsinformationen: StornomeldungsID: {rdMeldung.FieldData("Q0000").ValueString}; Vorgänger: {rdMeldung.FieldData("C66C6").ValueString}"
                            Else
                                strSubject = $"FATCA Meldung zur Periode {rdMeldung.FieldData("Q3800").ValueString}"
                                strDetails = $"Meldungsinformationen: MeldungsID: {rdMeldung.FieldData("Q0000").ValueString}; Kontonummer: {rdMeldung.FieldData("Q4204").ValueString}; Steuernummer: {rdMeldung.FieldData("Q6002").ValueString}; Steuerland: {rdMeldung.FieldData("Q6003").ValueString}; Wert: {rdMeldung.FieldData("Q4206").ValueString} {rdMeldung.FieldData("Q4207").ValueString}; Dividenden: {rdMeldung.FieldData("Q4208").ValueString}; Zinsen: {rdMeldung.FieldData("Q4209").ValueString}; Sonstiges: {rdMeldung.FieldData("Q4211").ValueString}; " & $"Erlöse/Rückkäufe: {rdMeldung.FieldData("Q4210").ValueString}"
                            End If
                    End Select

                    ' An event is archived only when CheckUniqueID returns False for the target.
                    ' Each event is dated today, is not web-public and has the type "Meldung".
                    If riMeldungsPerson IsNot Nothing Then
                        If Not DataBlock.GetDataEngine.CheckUniqueID(riMeldungsPerson) Then
                            Dim oArchive As New clArchiveManager(DataBlock, riMeldungsPerson.TableID)

                            oArchive.Target = riMeldungsPerson
                            oArchive.StartDate = Date.Today
                            oArchive.EndDate = Date.Today
                            oArchive.EventType = "Meldung"
                            oArchive.WebPublic = False
                            oArchive.Subject = strSubject
                            oArchive.Description = strDetails

                            oArchive.Archive()
                        End If
                    End If
                Next
            Catch ex As Exception
                ' The Try spans the whole loop, so the first failure stops the remaining rows and
                ' is reported once with the type's description.
                ShowError(ex, _TF("Fehler beim Anlegen der Ereignisse für den Meldungstyp {1}" & vbNewLine & "{0}", ex.Message, GetDescription(oType)))
            End Try
        End If
    End Sub

    Private Function SubmitBbk(ByRef strError As String) As Boolean
        ' InvV, AWZEL and AUSWI go through the NExt API, as does AWS when the BBK_SUBMIT_NEXT
        ' debug flag is set; otherwise AWS uses clMeldungBBK.
        If Type.IsAnyOf({enTransmissionType.enBbkInvv, enTransmissionType.enBbkAWZEL, enTransmissionType.enBbkAUSWI}) OrElse IsDebugFlagTrue("BBK_SUBMIT_NEXT") Then
            Dim oWS = clNExtAPI.GetNExtAccess()

            ' Without NExt access the routine returns False before Submitted is touched.
            If oWS Is Nothing Then
                Return False
            End If

            Dim oNext As New clNExtAPI(DataBlock, oWS)

            ' The value returned by the NExt upload is stored as ParentID.
            ParentID = oNext.Upload(File)
        Else
            Dim riKey As clRowIdentifier
            riKey = GetIssuerKey()

            Dim oBbK As New clMeldungBBK(Type, riKey)

            ' A failed upload returns False, with strError filled by clMeldungBBK.
            If oBbK.FileUpload(FixPath(FilePath), strError, [File]) = False Then
                Return False
            End If

            ' After the upload, the order list is matched by the file-name part of "dateiname"
            ' against FileName, and the first match's "auftragsid" becomes ParentID. With no
            ' match, ParentID is unchanged but the row is still marked submitted.
            Dim colAll As List(Of Dictionary(Of String, String)) = oBbK.GetList("DIR", "auftrag")

            If colAll Is Nothing Then
                Return False
            Else
                For Each oFile As Dictionary(Of String, String) In colAll
                    If FileName = IO.Path.GetFileName(oFile("dateiname")) Then
                        ParentID = oFile("auftragsid")
                        Exit For
                    End If
                Next
            End If
        End If

        Submitted = Now
        SubmittedBy = User.UserID

        Save()

        Return True
    End Function

    ''' <summary>
    ''' Resolves the issuer GS row through the report header: directly from MeldungsKopfID, or
    ''' through the ML row's Q06Q3 when only MeldungsID is set. MeldungsKopfID wins if both are set,
    ''' and Nothing is returned when any link is empty.
    ''' </summary>
    Public Function GetIssuerKey() As clRowIdentifier
        Dim riKey As clRowIdentifier = Nothing
        If IsNotEmpty(MeldungsKopfID) Then
            Dim riMK As New clRowIdentifier(MeldungsKopfID, xtbl.MK.Table)
            Dim rdMK = DataBlock.QueryRow(riMK)
            If Not rdMK.FieldData("Q362A").Empty Then
                riKey = New clRowIdentifier(rdMK.FieldData("Q362A").ValueString, xtbl.GS.Table)
            End If
        ElseIf IsNotEmpty(MeldungsID) Then
            Dim riML As New clRowIdentifier(MeldungsID, xtbl.ML.Table)
            Dim rdML = DataBlock.QueryRow(riML)
            If Not rdML.FieldData("Q06Q3").Empty Then
                Dim riMK As New clRowIdentifier(rdML.FieldData("Q06Q3").ValueString, xtbl.MK.Table)
                Dim rdMK = DataBlock.QueryRow(riMK)
                If Not rdMK.FieldData("Q362A").Empty Then
                    riKey = New clRowIdentifier(rdMK.FieldData("Q362A").ValueString, xtbl.GS.Table)
                End If
            End If
        End If
        Return riKey
    End Function

    Public Function ShowFile() As Boolean
        ' Opens the file when the fixed path exists; otherwise shows the same storage-dependent
        ' message as Submit and returns False.
        If FileExist(FixPath(FilePath)) Then
            mdTools.ShowFile(FixPath(FilePath))
            Return True
        Else
            If Settings.DBProps.DefaultArchiveStorage.Value = "S3" OrElse FilePath.StartsWith("s3://") Then
                If Settings.DBProps.ArchivePathS3.StringValue.StartsWithCI("s3://") Then
                    ShowInfo(_T("Die Datei konnte nicht gefunden werden."))
                Else
                    ShowInfo(_TF("Die Datei konnte nicht gefunden werden. Bitte überprüfen Sie, ob die Datei noch im Verzeichnis " & vbNewLine & "{0}" & vbNewLine & "vorhanden ist.", Settings.DBProps.ExportPath.FixedPathValue & "Meldungen\"))
                End If
            Else
                ShowInfo(_TF("Die Datei konnte nicht gefunden werden. Bitte überprüfen Sie, ob die Datei noch im Verzeichnis " & vbNewLine & "{0}" & vbNewLine & "vorhanden ist.", Settings.DBProps.ExportPath.FixedPathValue & "Meldungen\"))
            End If

            Return False
        End If
    End Function

    Friend Sub WriteFile(strPath As String, Optional strErrorPath As String = "")
        ' WriteAllBytes returns the final storage location, which becomes FilePath; AIFMD
        ' transmissions skip the PDF report archiving.
        FilePath = clArchiveStorage.WriteAllBytes(strPath, Encoding.GetEncoding("utf-8").GetBytes(DocumentData))
        If Type <> enTransmissionType.enAIFMD Then
            ArchiveReport()
        End If
    End Sub

    Friend Function ArchiveReport() As clFile
        Dim strType As String = String.Empty
        ' Maps Type to a report prefix and archives a PDF of "<prefix>_Meldung" against this row,
        ' e.g. enELMACRS uses "CRS_Meldung" and enBbkInvv uses "InvV_Meldung". FEIN returns
        ' Nothing without a report, and enUnknown or unlisted values throw.
        Dim riTransmission As New clRowIdentifier(Key, Table)

        Select Case Type
            Case enTransmissionType.enUnknown
                Throw New NotImplementedException(_T("Der Transmissiontype für die Dateiübertragung ist nicht definiert."))
            Case enTransmissionType.enELMAFSAK
                strType = $"FSAK"
            Case enTransmissionType.enELMADAC6
                strType = $"DAC6"
            Case enTransmissionType.enELMACRS
                strType = $"CRS"
            Case enTransmissionType.enELMAFATCA
                strType = $"FATCA"
            Case enTransmissionType.enAIFMD
                strType = $"AIFMD"
            Case enTransmissionType.enBbkInvv
                strType = $"InvV"
            Case enTransmissionType.enBbKAWS
                strType = $"AWS"
            Case enTransmissionType.enBbkAWZEL
                strType = $"AWZEL"
            Case enTransmissionType.enBbkAUSWI
                strType = $"AUSWI"
            Case enTransmissionType.enFOFEIN
                Return Nothing
            Case Else
                Throw New NotImplementedException(_T("Der Transmissiontype für die Dateiübertragung wurde nicht gefunden."))
        End Select

        Dim strReportName As String = $"{strType}_Meldung"
        Dim riReport As clRowIdentifier = GetReportIdentifierFromName(DataBlock, strReportName)

        If riReport Is Nothing Then
            ' When the report is not installed, the user can download it; a ShowInfo result of
            ' 1000 starts the download, and any other choice returns Nothing.
            If ShowInfo(GetRunningMainForm, _T("Bericht anzeigen"), _TF("Der Bericht ""{0}"" wurde nicht gefunden, möchten Sie den Bericht herunterladen?", strReportName), Nothing, Nothing, {_T("Ja"), _T("Nein")}) = 1000 Then
                riReport = frmNewReport.DownloadReport(DataBlock, strReportName)

                If riReport Is Nothing Then
                    ShowError(_TF("Der Bericht konnte nicht erstellt werden. Es wurde kein Bericht ""{0}"" gefunden." & vbNewLine & "Sie können diesen Bericht ""{0}"" im Dialog ""neuen Bericht erstellen"" mit dem Reiter ""mimevel Vorlagen"" herunterladen.", strReportName))
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If

        Dim oPJ As New clPrintJob(DataBlock, riReport)

        Try
            ' The recipient defaults to the header row and is replaced by the ML row when
            ' MeldungsID is set.
            oPJ.Recipient = New clRowIdentifier(MeldungsKopfID, xtbl.MK.Table)
            If IsNotEmpty(MeldungsID) Then
                oPJ.Recipient = New clRowIdentifier(MeldungsID, xtbl.ML.Table)
            End If

            If oPJ.Recipient Is Nothing Then
                ShowError(_T("Es wurde kein gültiger Datensatz ausgewählt"))
                Return Nothing
            End If

            ' The name starts with today's date as yyyy-MM-dd, then adds each non-empty value of
            ' Q3800, Q362A, Q0500 and Q3815 from the data block after an underscore, then ".pdf".
            ' With only Q3800 and Q3815 set it reads date_Q3800_Q3815.pdf.
            Dim strFileName As String = DateTime.Now.ToString("yyyy-MM-dd")
            If IsNotEmpty(DataBlock("Q3800").ValueString) Then
                strFileName &= $"_{DataBlock("Q3800").ValueString}"
            End If
            If IsNotEmpty(DataBlock("Q362A").ValueString) Then
                strFileName &= $"_{DataBlock("Q362A").ValueString}"
            End If
            If IsNotEmpty(DataBlock("Q0500").ValueString) Then
                strFileName &= $"_{DataBlock("Q0500").ValueString}"
            End If
            If IsNotEmpty(DataBlock("Q3815").ValueString) Then
                strFileName &= $"_{DataBlock("Q3815").ValueString}"
            End If
            strFileName &= ".pdf"

            ' AIFMD reports get an extra CustomExportLogic parameter; this applies when
            ' ArchiveReport is called directly, since WriteFile skips it for AIFMD.
            If strType = "AIFMD" Then
                oPJ.ReportData.ParameterCache.Add("CustomExportLogic", Nothing, True)
            End If

            Dim oResult As clFile = Nothing

            Try
                ' Archiving errors are shown and yield Nothing; the outer handler covers the steps
                ' before this point.
                oResult = clReporting.ArchiveReport(DataBlock, riTransmission, strFileName, strReportName, oPJ)
            Catch ex As Exception
                ShowError(ex)
            End Try

            Return oResult
        Catch ex As Exception
            ShowError(ex, _T("Ein Fehler beim Archivieren des Berichts ist aufgetreten."))
            Return Nothing
        End Try
    End Function

    Friend Sub AddHistoryResult(ByVal strData As String, ByVal strHistoryPath As String)
        ' Only the ELMA types (FSAK, DAC6, CRS, FATCA) record history; others return at once. Each
        ' call wraps the response in a fresh data element holding one result element with created
        ' and createdby attributes.
        Select Case Type
            Case enTransmissionType.enELMAFSAK, enTransmissionType.enELMADAC6, enTransmissionType.enELMACRS, enTransmissionType.enELMAFATCA
                Dim oXDoc As XElement = <data></data>
                Dim strBasicXml As String = oXDoc.ToString
                Dim oXMLDoc As New System.Xml.XmlDocument()
                oXMLDoc.LoadXml(strBasicXml)
                Dim oResult As System.Xml.XmlElement = oXMLDoc.CreateElement("result")
                ' XML responses are imported as child elements and also scanned by GetErrors; any
                ' other text is stored as the result's text content.
                If strData.StartsWith("<"c) Then
                    Dim oXml As New Xml.XmlDocument()
                    oXml.LoadXml(strData)
                    oResult.AppendChild(oXMLDoc.ImportNode(oXml.DocumentElement, True))

                    Dim colErrors As New List(Of String)
                    Dim colHints As New List(Of String)
                    Dim colProcessingHints As New List(Of String)

                    Try
                        GetErrors(Type, strData, colErrors, colHints, colProcessingHints)

                        ' Errors are appended to Errortext under "Fehler:", followed by the hints
                        ' under "Hinweise:", with a new line before any earlier text; this makes
                        ' CanApprove and CanSubmit return False. Hints alone leave Errortext
                        ' unchanged.
                        If colErrors.Count > 0 Then
                            Errortext &= If(IsNotEmpty(Errortext), vbNewLine, "") & "Fehler: " & vbNewLine & String.Join(vbNewLine, colErrors.ToArray) &
                                vbNewLine & "Hinweise: " & vbNewLine & String.Join(vbNewLine, colHints.ToArray)
                        End If
                    Catch ex As Exception
                        ' A parse failure is only reported; the response is still written below.
                        ShowInfo(Nothing, _T("Fehler beim Parsen des XMLs"), _T("Das Ergebnis-GetXmlNamespace konnte nicht korrekt geparst werden" & vbNewLine & "Die Rückmeldung wurde korrekt gespeichert."), strData)
                    End Try
                Else
                    oResult.InnerText = strData
                End If

                Dim oAttr As System.Xml.XmlAttribute = oXMLDoc.CreateAttribute("created")
                ' Local time in the format yyyyMMdd HHmmss.
                oAttr.Value = Now.ToString("yyyyMMdd HHmmss")
                oResult.Attributes.Append(oAttr)
                oAttr = oXMLDoc.CreateAttribute("createdby")
                oAttr.Value = User.UserID
                oResult.Attributes.Append(oAttr)

                ' The document was just created, so the append branch applies; the insert-before
                ' branch would put the newest result first.
                If oXMLDoc.DocumentElement.ChildNodes.Count = 0 Then
                    oXMLDoc.DocumentElement.AppendChild(oResult)
                Else
                    oXMLDoc.DocumentElement.InsertBefore(oResult, oXMLDoc.DocumentElement.ChildNodes(0))
                End If

                Dim strHistory As String = ""

                Using sw As New IO.StringWriter()
                    ' Serialises the data element with tab indentation into a string.
                    Using xw As New Xml.XmlTextWriter(sw)
                        xw.Formatting = Xml.Formatting.Indented
                        xw.IndentChar = vbTab
                        xw.Indentation = 1

                        oXMLDoc.WriteContentTo(xw)
                        xw.Flush()

                        strHistory = sw.ToString
                    End Using
                End Using

                ' On a real filesystem the block is appended to the history file, so the file can
                ' hold several consecutive data blocks that ValidateResponseFile later splits;
                ' History then gets the export path. Other storage writes through WriteAllBytes,
                ' and History takes the returned location.
                If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                    Using sr As New IO.StreamWriter(strHistoryPath, True)
                        sr.Write(strHistory)
                        sr.Flush()
                    End Using
                    History = MakeExportPath(strHistoryPath)
                Else
                    History = clArchiveStorage.WriteAllBytes(strHistoryPath, System.Text.Encoding.UTF8.GetBytes(strHistory))
                End If
                Return
            Case Else
                Return
        End Select
    End Sub

    Public Function ValidateResponseFile() As String
        ' Derives the reporting type from the header row before validating.
        Return ValidateResponseFile(GetReportingType())
    End Function

    Public Function ValidateResponseFile(strReportingType As String) As String
        If CanOpenHistory() Then
            Dim enType As enTransmissionType = enTransmissionType.enUnknown
            ' Maps reporting-type keys to channels, e.g. "FATCA_LU" to FATCA and "ESMA_DE" to
            ' AIFMD; any other key leaves enUnknown and the method returns "".
            Select Case strReportingType
                Case "BZSt_CRS", "CRS_DE", "CRS_LU"
                    enType = enTransmissionType.enELMACRS
                Case "BZSt_FATCA", "FATCA_DE", "FATCA_LU"
                    enType = enTransmissionType.enELMAFATCA
                Case "BZSt_FSAK"
                    enType = enTransmissionType.enELMAFSAK
                Case "ESMA_DE"
                    enType = enTransmissionType.enAIFMD
            End Select

            If enType <> enTransmissionType.enUnknown Then
                ' History may be a SequenceID: when it resolves to a file with a path, that path
                ' is used, otherwise History itself is taken as the path.
                Dim strHistoryFile = History
                Dim oFile = clFile.GetFileBySequenceID(DataBlock, History)
                If oFile IsNot Nothing AndAlso IsNotEmpty(oFile.File) Then
                    strHistoryFile = oFile.File
                End If

                If strHistoryFile.ToLower.EndsWith(".xml") Then
                    Try
                        Dim strResults As String = ""
                        Dim strXML As String = ReadAllText(FixPath(strHistoryFile))
                        Dim colErrors As New List(Of String)
                        Dim colHints As New List(Of String)
                        Dim colProcessingHints As New List(Of String)
                        ' Splits appended blocks, e.g. "<data>A</data><data>B</data>" becomes
                        ' "<data>A" and "B</data>"; GetErrors adds the missing opening or closing
                        ' tag to each piece before parsing.
                        Dim aResults = strXML.Split("</data><data>", StringSplitOptions.None)

                        For Each strResult In aResults
                            GetErrors(enType, strResult, colErrors, colHints, colProcessingHints)
                        Next

                        ' Errors and hints from all pieces are collected first, then the status
                        ' list is rebuilt once from the whole text.
                        CheckTransmissionStatus(strXML, colErrors, colHints, colProcessingHints)

                        If colErrors.Count > 0 Then
                            ' The combined text is returned, not stored; it starts with a new line
                            ' when Errortext already has content.
                            strResults &= If(IsNotEmpty(Errortext), vbNewLine, "") & "Fehler: " & vbNewLine & String.Join(vbNewLine, colErrors.ToArray) & vbNewLine & If(colHints.Count > 0, "Hinweise: " & vbNewLine & String.Join(vbNewLine, colHints.ToArray), "")
                        End If

                        Return strResults
                    Catch ex As Exception
                        ' Any read or parse failure returns a fixed message, and the status list
                        ' then stays as it was.
                        Return _T("Fehler beim Verarbeiten der Rückmeldung")
                    End Try
                End If
            End If
        End If

        Return ""
    End Function

    Private Function GetReportingType() As String
        ' Reads Q3815 of the header row, reached directly or through the ML row's Q06Q3; returns
        ' "" when neither ID is set.
        Dim strResult As String = ""
        If Not String.IsNullOrEmpty(MeldungsKopfID) Then
            strResult = MakeText(DataBlock.GetDomFirst("Q3815", {New String() {"Q3000", MeldungsKopfID}}))
        ElseIf Not String.IsNullOrEmpty(MeldungsID) Then
            Dim strMKID As String = MakeText(DataBlock.GetDomFirst("Q06Q3", {New String() {"Q0000", MeldungsID}}))
            strResult = MakeText(DataBlock.GetDomFirst("Q3815", {New String() {"Q3000", strMKID}}))
        End If
        Return strResult
    End Function

    ''' <summary>
    ''' Bound to the prefix ns2 for the ELMACS/ELMAFEHLER lookups in GetErrors.
    ''' </summary>
    Private Const ItzBundNamespace As String = "http://www.itzbund.de/ELAN/01"

    ''' <summary>
    ''' Zur Zeit nur für CRS, FATCA und AIFMD gedacht. Andere Rückmeldungen haben andere Strukturen
    ''' </summary>
    ''' <seealso cref="CheckTransmissionStatus"/>
    Public Shared Sub GetErrors(oType As enTransmissionType, strXML As String, ByRef colErrors As List(Of String), ByRef colHints As List(Of String), ByRef colProcessingHints As List(Of String))
        ' Sorts response codes into the three lists supplied by the caller, which are only
        ' appended to, so repeated calls accumulate. The input is trimmed so the prefix checks
        ' below see the first tag.
        strXML = strXML.Trim

        Select Case oType
#Region "CRS"
            Case enTransmissionType.enELMACRS
                Try
                    ' Text that is not XML is ignored. A fragment without an XML declaration is
                    ' wrapped in a data element, so both a whole response and a split piece can be
                    ' parsed.
                    If strXML.StartsWith("<"c) Then
                        Dim strPath As String = ""

                        If Not strXML.StartsWith("<?") Then
                            If Not strXML.StartsWith("<data>") Then
                                strXML = "<data>" & strXML
                            End If

                            If Not strXML.EndsWith("</data>") Then
                                strXML &= "</data>"
                            End If

                            strPath = "/data/result"
                        End If

                        Dim oXMLDoc As New System.Xml.XmlDocument()
                        oXMLDoc.LoadXml(strXML)

                        ' The XPath prefix gains one "/result" segment for each direct result
                        ' child of the root, so the FehlerID lookup follows the wrapping written
                        ' by AddHistoryResult.
                        For Each oChild As System.Xml.XmlNode In oXMLDoc.DocumentElement.ChildNodes
                            If oChild.NodeType = System.Xml.XmlNodeType.Element AndAlso DirectCast(oChild, System.Xml.XmlElement).Name = "result" Then
                                strPath &= "/result"
                            End If
                        Next

                        Dim namespaceManager As New System.Xml.XmlNamespaceManager(oXMLDoc.NameTable)
                        namespaceManager.AddNamespace("ns2", ItzBundNamespace)
                        Dim oNode As System.Xml.XmlNode = oXMLDoc.SelectSingleNode($"{strPath}/ns2:ELMACS/ns2:ELMAFEHLER/FehlerID", namespaceManager)

                        ' Any FehlerID other than 8000 is recorded as an error.
                        If oNode IsNot Nothing AndAlso oNode.InnerText <> "8000" Then
                            colErrors.Add(_TF("Diese Datei wurde mit dem Fehler {0} gekennzeichnet.", oNode.InnerText))
                        End If

                        ' Codes under Lieferungsdetails and Datensatzeintrag that start with CRS_E
                        ' are errors; matching by local name accepts any namespace prefix.
                        Dim colNodes As System.Xml.XmlNodeList = oXMLDoc.SelectNodes($"//*[local-name()='Lieferungsdetails']/*[local-name()='Code']")

                        For intNodeIndex = 0 To colNodes.Count - 1
                            Dim oCheckNode = colNodes.Item(intNodeIndex)
                            If oCheckNode.InnerText.StartsWith("CRS_E") Then
                                colErrors.Add(_TF("Bei der Einlieferung wurde ein Fehler mit dem Code {0} erkannt.", oCheckNode.InnerText))
                            End If
                        Next

                        colNodes = oXMLDoc.SelectNodes("//*[local-name() ='Datensatzeintrag']/*[local-name()='Code']")

                        For intNodeIndex = 0 To colNodes.Count - 1
                            Dim oCheckNode = colNodes.Item(intNodeIndex)
                            If oCheckNode.InnerText.StartsWith("CRS_E") Then
                                colErrors.Add(_TF("In der Datei wurde ein Datensatzeintrag mit dem Fehler {0} erkannt.", oCheckNode.InnerText))
                            End If
                        Next

                        ' For each Lieferungseintrag with a child ending in "Art" whose text is
                        ' FEHLER or HINWEIS, its Code, TextDeutsch and TextEnglisch children form
                        ' "code text (english)". The code prefix decides first, then the Art
                        ' value, with error as the default.
                        For Each oResultNode As System.Xml.XmlElement In oXMLDoc.SelectNodes("//*[local-name()='Lieferungseintrag']")
                            For Each oChildNode As System.Xml.XmlElement In oResultNode.ChildNodes
                                If MakeText(oChildNode.Name).EndsWithCI("Art") AndAlso MakeText(oChildNode.InnerText).IsAnyOf({"FEHLER", "HINWEIS"}) Then
                                    Dim strCode As String = ""
                                    Dim strTextDeutsch As String = ""
                                    Dim strTextEnglisch As String = ""

                                    For Each oChildNode2 As System.Xml.XmlElement In oResultNode.ChildNodes
                                        If MakeText(oChildNode2.Name).EndsWithCI("Code") Then
                                            strCode = oChildNode2.InnerText
                                        ElseIf MakeText(oChildNode2.Name).EndsWithCI("TextDeutsch") Then
                                            strTextDeutsch = oChildNode2.InnerText
                                        ElseIf MakeText(oChildNode2.Name).EndsWithCI("TextEnglisch") Then
                                            strTextEnglisch = oChildNode2.InnerText
                                        End If
                                    Next

                                    Dim strHint = $"{strCode} {strTextDeutsch} ({strTextEnglisch})"
                                    ' CRS_I_RESU_001 and CRS_I_RESU_002 each add one processing
                                    ' hint. Seeing both gives two, which CheckTransmissionStatus
                                    ' reads as enProcessed, while one alone reads as enReceived.
                                    If strCode.StartsWith("CRS_E_MESS_") Then
                                        ' Das hier sind Fehler
                                        colErrors.Add(strHint)
                                    ElseIf strCode.StartsWith("CRS_I_RESU_001") Then
                                        colProcessingHints.Add(strHint)
                                    ElseIf MakeText(strCode).StartsWith("CRS_I_RESU_002") Then
                                        colProcessingHints.Add(strHint)
                                    ElseIf MakeText(strCode).StartsWith("CRS_I_REP_") Then
                                        colHints.Add(strHint)
                                    ElseIf MakeText(strCode).StartsWith("CRS_E_REP_") Then
                                        colErrors.Add(strHint)
                                    ElseIf MakeText(oChildNode.InnerText).EqualsCI("HINWEIS") Then
                                        colHints.Add(strHint)
                                    Else
                                        colErrors.Add(strHint)
                                    End If
                                End If
                            Next
                        Next
                    End If
                Catch ex As Exception
                    ' CRS parse failures are shown here and not rethrown; the FATCA and AIFMD
                    ' branches have no handler of their own, so their failures reach the caller.
                    ShowError(ex, _TF("Die Fehler konnten nicht ausgelesen werden." & vbNewLine & ex.Message))
                End Try

#End Region

#Region "FATCA"
            Case enTransmissionType.enELMAFATCA
                ' Same wrapping as CRS, but the prefix starts at "/data" and gains "/result" per
                ' result child, e.g. "/data/result".
                If strXML.StartsWith("<"c) Then
                    Dim strPath As String = ""

                    If Not strXML.StartsWith("<?") Then
                        strPath = "/data"

                        If Not strXML.StartsWith("<data>") Then
                            strXML = "<data>" & strXML
                        End If

                        If Not strXML.EndsWith("</data>") Then
                            strXML &= "</data>"
                        End If
                    End If

                    Dim oXMLDoc As New System.Xml.XmlDocument()
                    oXMLDoc.LoadXml(strXML)

                    For Each oChild As System.Xml.XmlNode In oXMLDoc.DocumentElement.ChildNodes
                        If oChild.NodeType = System.Xml.XmlNodeType.Element AndAlso DirectCast(oChild, System.Xml.XmlElement).Name = "result" Then
                            strPath &= "/result"
                        End If
                    Next

                    Dim namespaceManager As New System.Xml.XmlNamespaceManager(oXMLDoc.NameTable)
                    namespaceManager.AddNamespace("ns2", ItzBundNamespace)
                    Dim oNode As System.Xml.XmlNode = oXMLDoc.SelectSingleNode(strPath & "/ns2:ELMACS/ns2:ELMAFEHLER/FehlerID", namespaceManager)
                    If oNode IsNot Nothing AndAlso oNode.InnerText <> "8000" Then
                        colErrors.Add(_TF("Diese Datei wurde mit dem Fehler {0} gekennzeichnet.", oNode.InnerText))
                    End If

                    ' FATCA Lieferungseintrag codes: E_MESS rejects the whole delivery, while
                    ' I_MESS and I_REP are hints.
                    Dim colNodes As System.Xml.XmlNodeList = oXMLDoc.SelectNodes($"//*[local-name()='Lieferungseintrag']/*[local-name()='Code']")

                    For intNodeIndex = 0 To colNodes.Count - 1
                        Dim oCheckNode = colNodes.Item(intNodeIndex)
                        If oCheckNode.InnerText.StartsWith("E_MESS") Then
                            colErrors.Add(_TF("Die Lieferung wurde vollumfänglich mit dem Code {0} abgewiesen.", oCheckNode.InnerText))
                        ElseIf oCheckNode.InnerText.StartsWith("I_RESU_001") Then
                            colProcessingHints.Add($"{_T("Die Lieferung ist eingegangen.")}{vbNewLine}{oCheckNode.InnerText}")
                            colProcessingHints.Add($"{_T("Die Lieferung ist verarbeitet.")}{vbNewLine}{oCheckNode.InnerText}")
                        ElseIf oCheckNode.InnerText.StartsWith("I_MESS") Then
                            colHints.Add(_TF("In der Datei wurden Hinweise zu der Lieferung erkannt.", oCheckNode.InnerText))
                        ElseIf oCheckNode.InnerText.StartsWith("I_REP") Then
                            colHints.Add(_TF("In der Datei wurden Hinweise zu einzelnen Reports erkannt.", oCheckNode.InnerText))
                        End If
                    Next

                    ' Per-report codes under Reporteintrag/CodeText that start with E_REP are
                    ' errors.
                    colNodes = oXMLDoc.SelectNodes($"//*[local-name() ='Reporteintrag']/*[local-name()='CodeText']/*[local-name()='Code']")

                    For intNodeIndex = 0 To colNodes.Count - 1
                        Dim oCheckNode = colNodes.Item(intNodeIndex)
                        If oCheckNode.InnerText.StartsWith("E_REP") Then
                            colErrors.Add(_TF("In der Datei wurde Abweisung einzelner Reports erkannt.", oCheckNode.InnerText))
                        End If
                    Next

                    ' Record-level errors are listed per reporting FI with its name and GIIN;
                    ' ReportingFIGIIN and ReportingFINm must be direct children, or reading
                    ' InnerText throws. Detail groups containing RecordLevelErrorCd are added as
                    ' formatted XML.
                    For Each oFIGroup As System.Xml.XmlElement In oXMLDoc.SelectNodes($"//*[local-name()='FATCARecordErrorFIGrp']")
                        Dim giin As String = oFIGroup("ReportingFIGIIN").InnerText
                        Dim name As String = oFIGroup("ReportingFINm").InnerText

                        For Each oChildNode As System.Xml.XmlElement In oFIGroup.ChildNodes
                            If MakeText(oChildNode.Name).EndsWithCI("FATCARecordErrorDetailGrp") AndAlso
                                MakeText(oChildNode.InnerXml).Contains("RecordLevelErrorCd") Then

                                colErrors.Add(_TF("Name : {0} (GIIN: {1}):" & vbNewLine & "{2}" & vbNewLine & "-------------------------------------------------------" & vbNewLine, name, giin, BeautifyXML(oChildNode.InnerXml)))
                            End If
                        Next
                    Next
                End If

#End Region

#Region "AIFMD"
            Case enTransmissionType.enAIFMD
                ' AIF and AIFM responses are told apart by whether any AIFError node exists; that
                ' prefix is then used for every element name below.
                If strXML.StartsWith("<"c) Then
                    ' Unterschieden werden können AIF- und AIFM-Reports.
                    If Not strXML.StartsWith("<?") Then
                        If Not strXML.StartsWith("<data>") Then
                            strXML = "<data>" & strXML
                        End If
                        If Not strXML.EndsWith("</data>") Then
                            strXML &= "</data>"
                        End If
                    End If

                    Dim oXMLDoc As New System.Xml.XmlDocument()
                    oXMLDoc.LoadXml(strXML)

                    Dim strAIFType As String
                    If oXMLDoc.SelectNodes($"//*[local-name()='AIFError']").Count > 0 Then
                        strAIFType = "AIF"
                    Else
                        strAIFType = "AIFM"
                    End If

                    ' Each error node yields one entry only when message, reference and a national
                    ' code are all present; the first AIFNationalCode or AIFMNationalCode found is
                    ' used.
                    For Each oResultNode As System.Xml.XmlElement In oXMLDoc.SelectNodes($"//*[local-name()='{strAIFType}Error']")
                        Dim strErrorReference As String = Nothing
                        Dim strErrorDescription As String = Nothing
                        Dim strBafinID As String = Nothing
                        For Each oChildNode As System.Xml.XmlElement In oResultNode.ChildNodes
                            If MakeText(oChildNode.Name).Equals($"{strAIFType}ErrorMessage") Then
                                strErrorDescription = oChildNode.InnerText
                            End If
                            If MakeText(oChildNode.Name).Equals($"{strAIFType}ErrorReference") Then
                                strErrorReference = oChildNode.InnerText
                            End If
                            If MakeText(oChildNode.Name).Equals($"{strAIFType}RecordIdentifier") Then
                                For Each oChildsChildNode As System.Xml.XmlElement In oChildNode.ChildNodes
                                    If MakeText(oChildsChildNode.Name).Equals($"AIFNationalCode") OrElse MakeText(oChildsChildNode.Name).Equals($"AIFMNationalCode") Then
                                        If IsEmpty(strBafinID) Then
                                            strBafinID = oChildsChildNode.InnerText
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If IsNotEmpty(strErrorDescription) AndAlso IsNotEmpty(strErrorReference) AndAlso IsNotEmpty(strBafinID) Then
                            colErrors.Add(_TF("BafinID: {0} | Fehler-Nummer: {1} | Fehler: {2}", strBafinID, strErrorReference, strErrorDescription))
                        End If
                    Next
                End If
#End Region
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the status list from the counts: exactly one processing hint gives enReceived, two
    ''' or more give enProcessed, any error gives enWithError, any hint gives enWithHints, and the
    ''' UsEmpfangsbestaetigungAnFi marker adds enProcessedIRS. Without History the only status is
    ''' enNotTransmitted.
    ''' </summary>
    Private Sub CheckTransmissionStatus(strXML As String, colErrors As List(Of String), colHints As List(Of String), colProcessingHints As List(Of String))
        mColTransmissionStatus = New List(Of enTransmissionStatus)

        If IsNotEmpty(History) Then
            If colProcessingHints.Count = 1 Then
                mColTransmissionStatus.Add(enTransmissionStatus.enReceived)
            End If

            If colProcessingHints.Count > 1 Then
                mColTransmissionStatus.Add(enTransmissionStatus.enProcessed)
            End If

            If colErrors.Count > 0 Then
                mColTransmissionStatus.Add(enTransmissionStatus.enWithError)
            End If

            If colHints.Count > 0 Then
                mColTransmissionStatus.Add(enTransmissionStatus.enWithHints)
            End If

            If strXML.Contains("UsEmpfangsbestaetigungAnFi") Then
                mColTransmissionStatus.Add(enTransmissionStatus.enProcessedIRS)
            End If
        Else
            mColTransmissionStatus.Add(enTransmissionStatus.enNotTransmitted)
        End If
    End Sub

    Public Shared Sub CreateReport(oDataBlock As clDataBlock, oVB As clVBA, riReportIdentifier As clRowIdentifier, ByVal strReportName As String, ByVal strMandator As String, ByVal strMandatorType As String, Optional dictParameters As Dictionary(Of String, Object) = Nothing)
        ' Exports a report as PDF into a new archive event for riReportIdentifier and opens it,
        ' then, after SaveAll, creates a new transmission row that stores the report key and the
        ' file's SequenceID.
        Dim oMeldungEvent As clEventReference = clEventReference.CreateNewEventReferenceWithEvent(oDataBlock, riReportIdentifier)
        Dim strMeldungsFileName As String = String.Concat(strReportName, ".pdf")
        Dim oReportArchiveFile As clFile

        With oMeldungEvent.Event
            .Event = "Bericht"
            .Subject = strMeldungsFileName
            .DateBegin = Date.Now

            oReportArchiveFile = .AddNewFile
            ' The archive path comes from the new file for the PDF name; on storage that is not a
            ' real filesystem the designation is also set explicitly.
            Dim strArchivePath As String = oReportArchiveFile.GetResultingArchive(strMeldungsFileName)
            oReportArchiveFile.File = strArchivePath

            oReportArchiveFile.DMSType = "Dokument"
            oReportArchiveFile.FileType = "pdf"
            If Not clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                oReportArchiveFile.Designation = strReportName
            End If

            ' The export writes to the fixed archive path, with the report key taken from
            ' data-block field 90001.
            oVB.ExportReport(oDataBlock("90001").ValueString, FixPath(strArchivePath),, dictParameters)

            mdTools.ShowFile(FixPath(oReportArchiveFile.File))
        End With

        oMeldungEvent.SaveAll(oDataBlock)

        Dim oMeldungExportRow As clRowData = clRowData.GetRowForAddNew(oDataBlock, xtbl.DU.Table)

        oMeldungExportRow.SetFieldData("C6690", riReportIdentifier.Key)
        oMeldungExportRow.SetFieldData("C6801", oReportArchiveFile.SequenceID)
        ' The Type column receives 1000, and History (C6802) gets the text from
        ' GetHistoryForReport.
        oMeldungExportRow.SetFieldData("C6800", 1000)
        oMeldungExportRow.SetFieldData("C6802", GetHistoryForReport(strMandatorType, strMandator))

        oMeldungExportRow.Save(oDataBlock)
    End Sub

    Private Shared Function GetHistoryForReport(ByVal strMandatorType As String, ByVal strMandator As String) As String
        ' Builds "Typ=<type>,Mandator=<mandator>" and drops absent parts together with the comma,
        ' e.g. only mandator "M1" gives "Mandator=M1"; both empty give "".
        Dim strHistory As String = String.Empty

        If IsNotEmpty(strMandatorType) Then
            strHistory &= $"Typ={strMandatorType}"
            If IsNotEmpty(strMandator) Then
                strHistory &= ","
            End If
        End If

        If IsNotEmpty(strMandator) Then
            strHistory &= $"Mandator={strMandator}"
        End If

        Return strHistory
    End Function

    Public Sub CheckMeldungskopfPendingFeedbackDIP(rdMK As clRowData)
        ' Lists this header's DIP transfers that are still pending; nothing is shown when the
        ' header has no transfer IDs.
        Dim oDIP As New clDIPAPI(DataBlock, GetDIPSettings())
        Dim strTransferIDs = GetCurrentMeldungskopfExtIDs(rdMK)

        If strTransferIDs.Any Then
            ' hier die Meldungen prüfen
            Dim strPendings = oDIP.GetPendingProtocols(strTransferIDs)

            ShowInfo(_T("Einreichungen prüfen"), _T("Aktuell befinden sich folgende Einreichunge noch in Bearbeitung:") & vbNewLine & String.Join(vbNewLine, strPendings))
        End If
    End Sub

    Public Sub UpdateMeldungskopfFeedbackDIP(rdMK As clRowData, Optional bMarkReceived As Boolean = False)
        ' Fetches protocols for all transfer IDs of the header and matches each protocol key to a
        ' transmission row through the joined file's 7Q912, storing the text through
        ' SetFeedbackDIP. With bMarkReceived, receipt is confirmed only for protocols that found a
        ' row.
        Dim oDIP As New clDIPAPI(DataBlock, GetDIPSettings())
        Dim strTransferIDs = GetCurrentMeldungskopfExtIDs(rdMK)

        If strTransferIDs.Any Then
            ' hier die Meldungen prüfen
            Dim dictProtocols = oDIP.GetProtocols(strTransferIDs)

            For Each kvpProtocol In dictProtocols
                Dim sqlGet As New clSQLQueryNew(xtbl.DU.Table)
                sqlGet.Fields.AddRange(xtbl.DU.Table.Fields)
                ' The join links the transmission's C6801 to the file's 7Q813, and C6999 to 7Q999.
                sqlGet.From.AddTable(xtbl.FI.Table, JOIN_TYPE.INNER_JOIN, New JoinMapEntry("C6", "7Q", "C6801", "7Q813", "C6999", "7Q999", Nothing, False, False, False, False, False, False))
                sqlGet.Where.AddSimplePart("7Q912", kvpProtocol.Key)

                Dim rdDU = sqlGet.GetFirstRowData(DataBlock)
                If rdDU IsNot Nothing Then
                    Dim oFile As New clFileTransmission(DataBlock, rdDU)

                    oFile.SetFeedbackDIP(kvpProtocol.Value)

                    If bMarkReceived Then
                        ConfirmReceivedDIPProtocol(kvpProtocol.Key)
                    End If
                End If
            Next
        End If
    End Sub


    Public Function GetCurrentMeldungskopfExtIDs(rdMK As clRowData) As List(Of String)
        ' Collects distinct 7Q912 values of files linked to this header's transmissions, filtered
        ' by comparing 7Q912 with "" under operator code 1048; each value is converted with
        ' MakeText.
        Dim sqlGet As New clSQLQueryNew(xtbl.DU.Table)
        sqlGet.Fields.AddRange({"7Q912"})
        sqlGet.From.AddTable(xtbl.FI.Table, JOIN_TYPE.INNER_JOIN, New JoinMapEntry("C6", "7Q", "C6801", "7Q813", "C6999", "7Q999", Nothing, False, False, False, False, False, False))
        sqlGet.Where.AddSimplePart("C66Q3", rdMK.Key)
        sqlGet.Where.AddSimplePart("7Q912", "", CType(1048, enClause_Operator))
        sqlGet.Distinct = True

        Dim result = DataBlock.GetDataEngine.GetListFromQuery(sqlGet.GetSQL, False)
        Dim lstResult As New List(Of String)

        ' A Nothing result gives an empty list, so callers can test Any.
        If result IsNot Nothing Then
            For Each strID In result
                lstResult.Add(MakeText(strID))
            Next
        End If

        Return lstResult
    End Function

    Public Sub ConfirmReceivedDIPProtocol(strExtId As String)
        Dim oDIP As New clDIPAPI(DataBlock, GetDIPSettings())

        oDIP.ConfirmReceivedProtocol(strExtId)
    End Sub

    Public Sub UpdateSingleFeedbackDIP()
        ' Pulls the protocol for this file's ExtID, which SubmitDIP set, and stores it.
        If File IsNot Nothing AndAlso Not IsEmpty(File.ExtID) Then
            Dim oDIP As New clDIPAPI(DataBlock, GetDIPSettings())
            Dim strFeedback As String = oDIP.GetProtocol(File.ExtID)

            SetFeedbackDIP(strFeedback)
        End If
    End Sub

    Public Sub SetFeedbackDIP(strFeedback As String)
        ' The protocol is kept as a text file whose designation is the ExtID. The first call
        ' creates and saves that file record and points History at its SequenceID; later calls
        ' overwrite the same file's contents. The row is saved in both cases.
        If File IsNot Nothing AndAlso Not IsEmpty(File.ExtID) Then
            Dim sqlGet As New clSQLQueryNew(xtbl.FI.Table)
            sqlGet.Where.AddSimplePart("7Q800", File.ExtID)
            If sqlGet.GetFirstRowData(DataBlock) Is Nothing Then
                Dim oFile As New clFile(DataBlock, DataBlock.GetNewRowWithAutocounter(xtbl.FI.Table))
                oFile.Designation = File.ExtID
                ' The stored name is derived from the new file row's identifier with a .txt
                ' extension, then turned into an archive path.
                oFile.File = MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oFile.Identifier, "", ".txt"))
                oFile.FileType = "txt"
                clArchiveStorage.WriteAllBytes(oFile.File, Encoding.UTF8.GetBytes(strFeedback))
                oFile.Save()

                History = oFile.SequenceID
            Else
                Dim oFile As New clFile(DataBlock, sqlGet.GetFirstRowData(DataBlock))
                clArchiveStorage.WriteAllBytes(oFile.File, Encoding.UTF8.GetBytes(strFeedback))
            End If

            Save()
        End If
    End Sub

    ''' <summary>
    ''' Lädt die Datei über DIP hoch. Die Datentransfernummer des Uploads wird die ExtID der Datei, unter
    ''' der UpdateSingleFeedbackDIP das Protokoll später abholt.
    ''' </summary>
    Private Function SubmitDIP() As Boolean
        ' Three-step upload: start returns a transfer ID, the bytes are sent under FileName with
        ' that ID, and finish closes the transfer.
        Dim oDIP As New clDIPAPI(DataBlock, GetDIPSettings())
        Dim strTransferID As String = oDIP.UploadStart()
        oDIP.Upload(clArchiveStorage.ReadAllBytes(FilePath), FileName, strTransferID)
        oDIP.UploadFinish(strTransferID)

        ' ExtID is saved on the file before the row is marked submitted, so later feedback lookups
        ' can find the file.
        File.ExtID = strTransferID
        File.Save()
        Submitted = Now
        SubmittedBy = User.UserID
        Save()

        Return True
    End Function

    Private Function GetDIPSettings() As clSettings.clWebSetting
        ' Builds DIP connection settings from the issuer's ELMA account configuration. A test or
        ' production identity host is chosen by the test-system flag, and an RS256 JWT is signed
        ' with the account's private key, with DIPID as the first two arguments and 65 as another;
        ' the procedure is Type's description.
        Dim oActConf = clKiStAMManager.clElmaAccountConfiguration.GetConfiguration(GetIssuerKey)

        Dim strIdentityHost As String = ""
        If oActConf.KiStAvDL_UseTestSystem Then
            strIdentityHost = "https://mds-ktst.bzst.bund.de/auth/realms/mds"
        Else
            strIdentityHost = "https://mds.bzst.bund.de/auth/realms/mds"
        End If

        Dim strJwt As String = clDIPAPI.CreateJwtRS256(oActConf.DIPID, oActConf.DIPID, strIdentityHost, 65, clDIPAPI.GetRsaPrivateKey(oActConf.GetDIPKeyPair).ExportPkcs8PrivateKeyPem)

        Dim csSFTP As New clSettings.clWebSetting("DIP")
        csSFTP.Name = "DIP"
        csSFTP.SetSetting("signedJWT", strJwt)
        csSFTP.SetSetting("procedure", GetDescription(Type))
        csSFTP.SetSetting("deactivated", False)
        csSFTP.SetSetting("useTestSystem", oActConf.KiStAvDL_UseTestSystem)

        Return csSFTP
    End Function

    Private Function SubmitBafin(ByRef strError As String) As Boolean
        ' Runs the Bafin upload on a separate thread and returns without waiting. The result
        ' variable and lInProgress are written by that thread, and every error message is passed
        ' to the main thread through InvokeInMainThread.
        Dim oActConf = clBafinAPI.clBafinAccountConfiguration.GetConfiguration(enTransmissionType.enAIFMD, GetIssuerKey)

        Dim oReportUploadResult As clBafinAPI.clReportUploadResult
        Dim lInProgress As Boolean = True

        Dim t As New Threading.Thread(
            Sub()
                Try
                    Dim oBafin As New clBafinAPI(enTransmissionType.enAIFMD, oActConf, ShowDevInfo)

                    ' The barcode key is cut to at most 20 characters, e.g. a 25-character key
                    ' keeps its first 20.
                    Dim strAIFMID As String = DMSBarcodeKey()

                    ' Let us be sure not to exceed 20 characters
                    If strAIFMID.Length > 20 Then
                        strAIFMID = strAIFMID.Substring(0, 20)
                    End If

                    ' Prefers a gz file row with this designation that is linked to this
                    ' transmission and has 7Q809 false; its upload name is that designation plus
                    ' ".gz".
                    Dim sqlGet As New clSQLQueryNew(xtbl.FI.Table)
                    sqlGet.Where.AddSimplePart("7Q800", Me.FileDesignation)
                    sqlGet.Where.AddSimplePart("7Q802", "gz")
                    sqlGet.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "7Q811", "7Q812", "7Q810"))
                    sqlGet.Where.AddSimplePart("7Q809", False)

                    Dim rdFI = sqlGet.GetFirstRowData(DataBlock)
                    Dim strFilePath As String = String.Empty
                    Dim strZipFileName As String = String.Empty
                    If rdFI IsNot Nothing Then
                        strFilePath = rdFI.FieldData("7Q801").ValueString
                        strZipFileName = $"{rdFI.FieldData("7Q800").ValueString}.{rdFI.FieldData("7Q802").ValueString}"
                    ElseIf Me.File.FileType.Equals("xml") Then
                        If clArchiveStorage.IsLocalFilesystem(FixPath(FilePath)) AndAlso clArchiveStorage.Exists($"{FixPath(FilePath)}.gz") Then
                            ' we do have a local file named {filename}.gz
                            If clArchiveStorage.Exists([File].File.Replace("xml", "gz")) Then
                                strFilePath = [File].File.Replace("xml", "gz")
                                strZipFileName = $"{FileDesignation}.gz"
                            ElseIf clArchiveStorage.Exists($"{[File].File}.gz") Then
                                strFilePath = $"{[File].File}.gz"
                                strZipFileName = $"{FileName}.gz"
                            Else
                                InvokeInMainThread(
                                Sub()
                                    ShowError(_TF("Es fehlt die .gz Datei zur XML Datei ({0})", FixPath(Me.FileName)))
                                End Sub)
                            End If
                        Else
                            InvokeInMainThread(
                            Sub()
                                ShowError(_TF("Es fehlt die .gz Datei zur XML Datei ({0})", FixPath(Me.FileName)))
                            End Sub)
                            Return
                        End If
                    End If

                    Try
                        ' Names starting with "AIF_" go to the AIF upload and all others to the
                        ' AIFM upload; .Result blocks the worker thread until the call completes.
                        If strZipFileName.StartsWith("AIF_") Then
                            oReportUploadResult = oBafin.UploadAIFReportAsync(strZipFileName, strAIFMID, clArchiveStorage.ReadAllBytes(strFilePath)).Result
                        Else
                            oReportUploadResult = oBafin.UploadAIFMReportAsync(strZipFileName, strAIFMID, clArchiveStorage.ReadAllBytes(strFilePath)).Result
                        End If
                    Catch ex As Exception
                        InvokeInMainThread(
                                    Sub()
                                        ShowError(ex, ex.Message, True)
                                    End Sub)
                    End Try
                Catch ex As Exception
                    InvokeInMainThread(
                        Sub()
                            ShowError(ex, ex.Message, True)
                        End Sub)
                Finally
                    ' Cleared in Finally, so it becomes False on every exit path, errors included.
                    lInProgress = False
                End Try
            End Sub)
        t.Start()
    End Function

#End Region

End Class
