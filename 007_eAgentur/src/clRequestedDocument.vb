''' <summary>
''' Ein angefordertes Dokument (Tabelle 7U, RD): was von wem (Ziel, Kontakt, Vorgang) angefordert
''' wurde, wem die Anforderung zugewiesen ist, und wann das Dokument einging und geprüft wurde.
''' </summary>
Public Class clRequestedDocument
    Inherits clRowObjectsBase

#Region "Constructor"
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

    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return xtbl.RD.TableID
        End Get
    End Property

#Region "Data columns"
    <FieldID(xtbl.RD.FileSequence)> Public Property FileSequence As String
    <FieldID(xtbl.RD.CaseID)> Public Property CaseID As String
    <FieldID(xtbl.RD.ContactID)> Public Property ContactID As String
    <FieldID(xtbl.RD.Status)> Public Property Status As String
    <FieldID(xtbl.RD.AssignedTo)> Public Property AssingnedTo As String
    <FieldID(xtbl.RD.Requested)> Public Property Requested As Date?
    <FieldID(xtbl.RD.ReceiptDate)> Public Property Receipt As Date?
    <FieldID(xtbl.RD.Reminded)> Public Property Reminded As Date?
    <FieldID(xtbl.RD.DueDate)> Public Property DueDate As Date?
    <FieldID(xtbl.RD.TargetID)> <mdColumnStyle.NoColumn> Public Property TargetID As String
    <FieldID(xtbl.RD.TargetTable)> <mdColumnStyle.NoColumn> Public Property TargetTable As String
    <FieldID(xtbl.RD.TargetOwner)> <mdColumnStyle.NoColumn> Public Property TargetOwner As String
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
            If String.IsNullOrEmpty(TargetID) OrElse Not TableMap.ContainsKey(TargetTable) Then Return Nothing
            Return New clRowIdentifier(TargetID, TargetOwner, TargetTable)
        End Get
        Set(value As clRowIdentifier)
            TargetID = value?.Key
            TargetOwner = value?.Owner
            TargetTable = value?.TableID
        End Set
    End Property

End Class
