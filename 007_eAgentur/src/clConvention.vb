''' <summary>
''' Eine Veranstaltung (Tabelle 7C) mit ihren Tagesordnungspunkten (7G) und den Stimmergebnissen
''' ihrer Teilnehmer (7H).
''' </summary>
Public Class clConvention
    Private ReadOnly DataBlock As clDataBlock

    Public ReadOnly Property Row As clRowData

    Public Sub New(oDataBlock As clDataBlock, strKey As String, strOwner As String)
        Me.New(oDataBlock, New clRowIdentifier(strKey, strOwner, "7C"))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oIdentifier As clRowIdentifier)
        DataBlock = oDataBlock
        Row = oDataBlock.QueryRow(oIdentifier)
    End Sub

    Public ReadOnly Property Identifier As clRowIdentifier
        Get
            Return Row.Identifier
        End Get
    End Property

    ''' <summary>Das Produkt (21000) der Veranstaltung, leer ohne Produkt.</summary>
    Public ReadOnly Property Produkt As String
        Get
            Return Row.FieldData("7C621").ValueString
        End Get
    End Property

    ''' <summary>Die Stimmzettel-Konfiguration (XML clVoteDefinition).</summary>
    Public ReadOnly Property ScanDef As String
        Get
            Return Row.FieldData("7C816").ValueString
        End Get
    End Property

    ''' <summary>
    ''' Die TOPs der Veranstaltung nach Sortierung (7G808) und Nummer (7G800); mit bOnlyVotable nur
    ''' die abstimmbaren (7G803).
    ''' </summary>
    Public Function GetTops(bOnlyVotable As Boolean) As List(Of clRowData)
        Dim sqlTops As New clSQLQueryNew(xtbl.TP.Table)
        sqlTops.Fields.AddRange(xtbl.TP.Table.NormalFields())
        sqlTops.Where.AddSimplePart("7G67C", Row.Key)
        sqlTops.Where.AddSimplePart("7G999", Row.Owner)
        Return (From rdTop In sqlTops.GetRowDataList(DataBlock)
                Where Not bOnlyVotable OrElse rdTop.FieldData("7G803").ValueBoolean
                Order By rdTop.FieldData("7G808").ValueInteger, rdTop.FieldData("7G800").ValueString).ToList()
    End Function

    ''' <summary>Die Stimmergebnisse (7H) eines Teilnehmers, nach der ID ihres TOPs (7H67G).</summary>
    Public Function GetVotes(strAttendeeKey As String) As Dictionary(Of String, clRowData)
        Dim sqlVotes As New clSQLQueryNew(xtbl.SE.Table)
        sqlVotes.Fields.AddRange(xtbl.SE.Table.NormalFields())
        sqlVotes.Where.AddSimplePart("7H67C", Row.Key)
        sqlVotes.Where.AddSimplePart("7H67D", strAttendeeKey)
        Dim dicVotes As New Dictionary(Of String, clRowData)
        For Each rdVote As clRowData In sqlVotes.GetRowDataList(DataBlock)
            dicVotes(rdVote.FieldData("7H67G").ValueString) = rdVote
        Next
        Return dicVotes
    End Function
End Class
