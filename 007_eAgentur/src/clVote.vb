' Maps one row of the table with ID "7H" to typed properties, each bound to a field code through
' its FieldID attribute. The constructors create an empty object, bind one to a data block, or
' bind one to an existing row, found through a row identifier if needed. Save passes straight to
' the base class, and GetVote is a separate shared lookup that returns raw row data rather than a
' clVote.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports eAgentur.APIs

Public Class clVote
    Inherits clRowObjectsBase

    Public Overrides ReadOnly Property TableID() As String
        Get
            Return "7H"
        End Get
    End Property

    Sub New()
        MyBase.New()
    End Sub

    Sub New(ByVal oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        ' Looks up the row for oRI in the data block, then chains to the row-based constructor so
        ' both paths end in the same base setup.
        Me.New(oDataBlock, oDataBlock.QueryRow(oRI, False))
    End Sub

    Sub New(oDataBlock As clDataBlock, oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    Public Overrides Function Save(Optional strUserName As String = Nothing) As String
        Return MyBase.Save(strUserName)
    End Function

#Region "Properties"
    <FieldID("7H000")> Public Property ID As String
    <FieldID("7H67D")> Public Property Attendee As String
    <FieldID("7H67G")> Public Property AgendaItem As String
    <FieldID("7H67C")> Public Property ConventionId As String
    <FieldID("7H800")> Public Property Instruction As String
    <FieldID("7H801")> Public Property Result As String
    <FieldID("7H804")> Public Property Votes As Decimal
    <FieldID("7H805")> Public Property InactiveVotes As Decimal
#End Region


    Public Shared Function GetVote(oDataBlock As clDataBlock, strAttendantId As String, strAgendaItemId As String) As clRowData
        Dim oSelect As clSQLQueryNew = New clSQLQueryNew(eAgentur.xtbl.SE.Table, enSqlFlags.None)

        ' These two codes are the same fields as the Attendee and AgendaItem properties, so the
        ' query matches on attendee and agenda item together.
        oSelect.Where.AddSimplePart(oDataBlock.FieldMap("7H67D"), strAttendantId)
        oSelect.Where.AddSimplePart(oDataBlock.FieldMap("7H67G"), strAgendaItemId)
        ' Also filters field 7H999 on the current settings UID.
        oSelect.Where.AddSimplePart(oDataBlock.FieldMap("7H999"), mdGlobals.Settings.UID)

        Return oDataBlock.GetDataEngine().GetRowDataFromQuery(oSelect, Nothing)
    End Function
End Class
