''' <summary>
''' Eine Veranstaltung / Versammlung (Tabelle 7C) mit ihren Tagesordnungspunkten (7G) und den
''' Stimmen der Teilnehmer (7H); ScanDef ist die Stimmzettel-Konfiguration für den Scan.
''' </summary>
Public Class clConvention
    Inherits clRowObjectsBase

    <mdColumnStyle.NoColumn>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "7C"
        End Get
    End Property

#Region "Constructor"
    Public Sub New()
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oIdentifier As clRowIdentifier)
        MyBase.New(oDataBlock, oIdentifier)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, strKey As String, strOwner As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strKey, strOwner, "7C"))
    End Sub
#End Region

#Region "Data columns"
    <FieldID("7C001")> Public Property Name As String
    <FieldID("7C002")> Public Property Begin As Date?
    <FieldID("7C003")> Public Property [End] As Date?
    <FieldID("7C621")> Public Property Produkt As String
    <FieldID("7C67D")> Public Property Verwalter As String
    <FieldID("7C801")> Public Property VoteDate As Date?
    <FieldID("7C816")> <mdColumnStyle.NoColumn> Public Property ScanDef As String
#End Region

    ''' <summary>Die Tagesordnungspunkte nach ihrer Sortierung; bOnlyTunable nur die, über die abgestimmt wird (7G803).</summary>
    Public Function GetTops(bOnlyTunable As Boolean) As List(Of clRowData)
        Dim oQuery As New clSQLQueryNew(TableMap("7G"))
        oQuery.Where.AddSimplePart("7G67C", Key)
        oQuery.Where.AddSimplePart("7G999", Owner)
        If bOnlyTunable Then oQuery.Where.AddSimplePart("7G803", True)
        oQuery.Sort.Add("7G808", Nothing)
        Return oQuery.GetRowDataList(DataBlock)
    End Function

    ''' <summary>Die Stimmen (7H) eines Teilnehmers zu dieser Veranstaltung, je Tagesordnungspunkt.</summary>
    Public Function GetVotes(strAttendeeKey As String) As Dictionary(Of String, clRowData)
        Dim oQuery As New clSQLQueryNew(TableMap("7H"))
        oQuery.Where.AddSimplePart("7H67C", Key)
        oQuery.Where.AddSimplePart("7H67D", strAttendeeKey)
        Dim dicVotes As New Dictionary(Of String, clRowData)
        For Each oRow In oQuery.GetRowDataList(DataBlock)
            dicVotes(oRow.FieldData("7H67G").ValueString) = oRow
        Next
        Return dicVotes
    End Function

End Class
