''' <summary>
''' Ein angefordertes Dokument (Tabelle 7U, RD): was von wem (Ziel, Kontakt, Vorgang) angefordert
''' wurde, wem die Anforderung zugewiesen ist, und wann das Dokument einging und geprüft wurde.
''' </summary>
Public Class clRequestedDocument
    Inherits clRowObjectsBase

#Region "Constructor"
    ''' <summary>
    ''' The overloads pass a data block and either an identifier or an already loaded row on to
    ''' clRowObjectsBase. The parameterless one passes nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oIdentifier As clRowIdentifier)
        MyBase.New(oDataBlock, oIdentifier)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub
#End Region

    ''' <summary>
    ''' NoColumn keeps the table id out of grids. The RD table id ties every FieldID below to that
    ''' table.
    ''' </summary>
    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return xtbl.RD.TableID
        End Get
    End Property

#Region "Data columns"
    ''' <summary>
    ''' Holds the SequenceID of the assigned file. SetFile writes it and checks it to tell whether a
    ''' file is already assigned.
    ''' </summary>
    <FieldID(xtbl.RD.FileSequence)> Public Property FileSequence As String
    <FieldID(xtbl.RD.CaseID)> Public Property CaseID As String
    <FieldID(xtbl.RD.ContactID)> Public Property ContactID As String
    <FieldID(xtbl.RD.Status)> Public Property Status As String
    <FieldID(xtbl.RD.AssignedTo)> Public Property AssingnedTo As String
    <FieldID(xtbl.RD.Requested)> Public Property Requested As Date?
    <FieldID(xtbl.RD.ReceiptDate)> Public Property Receipt As Date?
    <FieldID(xtbl.RD.Reminded)> Public Property Reminded As Date?
    <FieldID(xtbl.RD.DueDate)> Public Property DueDate As Date?
    ''' <summary>
    ''' The six NoColumn target fields are hidden in grids and are meant to be read and written as
    ''' sets through Target and TargetObject.
    ''' </summary>
    <FieldID(xtbl.RD.TargetID)> <mdColumnStyle.NoColumn> Public Property TargetID As String
    <FieldID(xtbl.RD.TargetTable)> <mdColumnStyle.NoColumn> Public Property TargetTable As String
    <FieldID(xtbl.RD.TargetOwner)> <mdColumnStyle.NoColumn> Public Property TargetOwner As String
    <FieldID(xtbl.RD.TargetObjectID)> <mdColumnStyle.NoColumn> Public Property TargetObjectID As String
    <FieldID(xtbl.RD.TargetObjectTable)> <mdColumnStyle.NoColumn> Public Property TargetObjectTable As String
    <FieldID(xtbl.RD.TargetObjectOwner)> <mdColumnStyle.NoColumn> Public Property TargetObjectOwner As String
    <FieldID(xtbl.RD.RequirementReport)> Public Property RequirementReport As String
    <FieldID(xtbl.RD.LegalForm)> Public Property LegalForm As String
    <FieldID(xtbl.RD.DMSType)> Public Property DMSType As String
    <FieldID(xtbl.RD.Comment)> Public Property Comment As String
    <FieldID(xtbl.RD.Mandatory)> Public Property Mandatory As Boolean
    <FieldID(xtbl.RD.Verified)> Public Property Verified As Date?
    <FieldID(xtbl.RD.VerifiedBy)> Public Property VerifiedBy As String
#End Region

    ''' <summary>Der Datensatz, für den das Dokument angefordert wurde; Nothing ohne Ziel.</summary>
    <mdColumnStyle.NoColumn>
    Public Property Target As clRowIdentifier
        Get
            ' The result is Nothing both when there is no id and when TargetTable is not a key of
            ' TableMap. For example, a stored id with an unknown table yields Nothing even though
            ' all three fields are filled.
            If String.IsNullOrEmpty(TargetID) OrElse Not TableMap.ContainsKey(TargetTable) Then Return Nothing
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            ' Assigning Nothing clears all three fields, because each null-conditional access
            ' yields Nothing.
            TargetID = value?.Key
            TargetOwner = value?.Owner
            TargetTable = value?.TableID
        End Set
    End Property

    ''' <summary>Das Objekt, aus dem die Anforderung stammt (z.B. eine Übertragung).</summary>
    <mdColumnStyle.NoColumn>
    Public Property TargetObject As clRowIdentifier
        Get
            ' Same rule as Target: no id, or a table missing from TableMap, gives Nothing.
            If String.IsNullOrEmpty(TargetObjectID) OrElse Not TableMap.ContainsKey(TargetObjectTable) Then Return Nothing
            Return New clRowIdentifier(TargetObjectID, TargetObjectOwner, TargetObjectTable)
        End Get
        Set(value As clRowIdentifier)
            TargetObjectID = value?.Key
            TargetObjectOwner = value?.Owner
            TargetObjectTable = value?.TableID
        End Set
    End Property

    ''' <summary>
    ''' Ordnet dem angeforderten Dokument die eingegangene Datei zu (Dokumentart, Vorgang, Ziel).
    ''' Hat es schon eine Datei, wird bei bAskReplace gefragt; Nothing, wenn sie bleiben soll.
    ''' </summary>
    Public Function SetFile(oFile As clFile, bAskReplace As Boolean) As clFile
        ' The question is asked only when a file is already assigned and bAskReplace is True. Any
        ' answer other than option 1 keeps the old file. Without bAskReplace, an existing file is
        ' replaced without asking.
        If IsNotEmpty(FileSequence) AndAlso bAskReplace AndAlso
           mdTools.Ask(Nothing, _T("Angefordertes Dokument"), _T("Zu diesem angeforderten Dokument gibt es bereits eine Datei. Soll sie ersetzt werden?"),
                       {_Option(_T("Ja"), 1), _Option(_T("Nein"), 2)}) <> 1 Then
            Return Nothing
        End If
        ' The file takes over the request's DMS type, legal form and case. Its target is
        ' overwritten only when the request's Target resolves; otherwise the file keeps its own.
        oFile.DMSType = DMSType
        oFile.LegalForm = LegalForm
        oFile.CaseID = CaseID
        If Target IsNot Nothing Then oFile.Target = Target
        ' The request records the file's SequenceID. SetFile itself calls no save, so the caller
        ' must store both objects.
        FileSequence = oFile.SequenceID
        Return oFile
    End Function

    ''' <summary>Legt am Ziel ein Ereignis "Dokumentanforderung" mit Dokumentart und Kommentar an.</summary>
    Public Function CreateEvent() As clEventReference
        ' The event reference is created on Target and saved at once by SaveAll. Its subject is
        ' the DMS type and its comment is copied from the request.
        Dim oER = clEventReference.CreateNewEventReferenceWithEvent(DataBlock, Target)
        oER.Event.Event = "Dokumentanforderung"
        oER.Event.Subject = DMSType
        oER.Event.Comment = Comment
        oER.SaveAll(DataBlock)
        Return oER
    End Function

End Class
