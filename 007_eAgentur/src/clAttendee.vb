' Maps an attendee row of table "7D" onto typed properties, each bound to a column by its FieldID
' attribute. It also answers whether an agenda item belongs to a convention. Every constructor
' passes the data block, and where given the row, on to clRowObjectsBase. The instance access
' check forwards to the shared one with its own DataBlock, which asks the data engine about a
' count over xtbl.TP rows.
Imports System.Xml.Serialization

#Region "BusObj"
Partial Public Class clAttendee
    Inherits clRowObjectsBase

    Private _ID As String
    Private _Status As String
    Private _Comment As String
    Private _ConventionId As String
    Private _Votes As Decimal
    Private _InactiveVotes As Decimal
    Private _NoEmpower As Boolean
    Private _IsEmpowered As Boolean


    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub New(oDataBlock As clDataBlock)
        MyBase.New(oDataBlock)
    End Sub

    Public Sub New(oDataBlock As clDataBlock, oRI As clRowIdentifier)
        ' Fetches the row for the identifier with QueryRow, passing False as its second argument,
        ' and hands it to the row-based constructor.
        Me.New(oDataBlock, oDataBlock.QueryRow(oRI, False))
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    ''' <summary>
    ''' "7D" is the prefix of every FieldID below, e.g. "7D811" for Votes, so the two must stay in
    ''' step.
    ''' </summary>
    Public Overrides ReadOnly Property TableID As String
        Get
            Return "7D"
        End Get
    End Property

    <FieldID("7D000")>
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property

    <FieldID("7D001")>
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    <FieldID("7D004")>
    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            _Comment = value
        End Set
    End Property

    <FieldID("7D67C")>
    Public Property ConventionId As String
        Get
            Return _ConventionId
        End Get
        Set(value As String)
            _ConventionId = value
        End Set
    End Property

    ''' <summary>
    ''' Votes and InactiveVotes are Decimal, so vote weights may be fractional.
    ''' </summary>
    <FieldID("7D811")>
    Public Property Votes As Decimal
        Get
            Return _Votes
        End Get
        Set(value As Decimal)
            _Votes = value
        End Set
    End Property

    <FieldID("7D814")>
    Public Property InactiveVotes As Decimal
        Get
            Return _InactiveVotes
        End Get
        Set(value As Decimal)
            _InactiveVotes = value
        End Set
    End Property

    <FieldID("7D810")>
    Public Property NoEmpower As Boolean
        Get
            Return _NoEmpower
        End Get
        Set(value As Boolean)
            _NoEmpower = value
        End Set
    End Property

    <FieldID("7D813")>
    Public Property IsEmpowered As Boolean
        Get
            Return _IsEmpowered
        End Get
        Set(value As Boolean)
            _IsEmpowered = value
        End Set
    End Property

    ''' <summary>
    ''' Convenience overload that uses this object's DataBlock for the check.
    ''' </summary>
    Public Function HasAccessToAgendaItem(strAgendaItemId As String, strConventionId As String) As Boolean
        Return HasAccessToAgendaItem(DataBlock, strAgendaItemId, strConventionId)
    End Function
    Public Shared Function HasAccessToAgendaItem(oDataBlock As clDataBlock, strAgendaItemId As String, strConventionId As String) As Boolean
        ' Selects only a DOMCount over VeranstaltungsID, so the query yields a single aggregate
        ' and no rows.
        Dim oSQL = New clSQLQueryNew(xtbl.TP.Table, enSqlFlags.None)
        oSQL.Fields.Add(New clSQLQueryNew.clGroupFunctionField(xtbl.TP.VeranstaltungsID, clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount))
        oSQL.Where.AddSimplePart(oDataBlock.FieldMap.Item(xtbl.TP.fConventionAgendaID), strAgendaItemId)
        oSQL.Where.AddSimplePart(oDataBlock.FieldMap.Item(xtbl.TP.VeranstaltungsID), strConventionId)
        ' Besides the agenda item and convention ids, the filter requires fInternalDelete to equal
        ' Settings.UID.
        oSQL.Where.AddSimplePart(oDataBlock.FieldMap.Item(xtbl.TP.fInternalDelete), Settings.UID)
        ' The answer is whatever GetBoolFromQuery makes of that count.
        Return oDataBlock.GetDataEngine().GetBoolFromQuery(oSQL)
    End Function

End Class
#End Region
