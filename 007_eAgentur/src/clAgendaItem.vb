''' <summary>
''' Maps one table row onto typed properties: each property is bound to a column through its FieldID
''' attribute, and every field code shares the prefix that TableID returns. The constructor that
''' takes a row identifier first loads the row with QueryRow (second argument False) and then hands
''' it to the row-based constructor.
''' </summary>
Public Class clAgendaItem
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID As String
        Get
            Return "7G"
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        Me.New(oDataBlock, oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    <FieldID("7G000")> Property ID As String
    <FieldID("7G67G")> Property ParentId As String

    <FieldID("7G800")> Property No As String
    <FieldID("7G801")> Property Name As String
    <FieldID("7G67C")> Property ConventionId As String
    <FieldID("7G808")> Property Sort As Int32
    <FieldID("7G809")> Property Description As String
    <FieldID("7G807")> Property Comment As String
    <FieldID("7G803")> Property Tunable As Boolean
    <FieldID("7G802")> Property VoteBase As Int32
    <FieldID("7G806")> Property SubAgendaItemVotes As Int32

End Class
