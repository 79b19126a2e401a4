' Maps one accounting mandator row of table 24 to typed properties and offers queries limited to
' that mandator's key: transaction types, booking keys, VAT entries and the first and last
' transaction dates. JournalUntil holds the end of the closed journal period. Closing moves it to
' the next period, reopening moves it back one month, and both persist with Save. Instances are
' cached per mandator key and rebound to the caller's data block on each cache hit.
Option Strict Off

Imports System.Collections.Generic
Imports eAgentur.xtbl

''' <summary>
''' accounting mandator
''' </summary>
<TableID("24")>
Public Class clAccountingMandator
    Inherits clRowObjectsBase

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal strID As String)
        MyBase.New(oDataBlock, New clRowIdentifier(strID, MN.Table.DefaultOwner(), MN.Table))
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(oDataBlock, oRI)
    End Sub

    Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(oDataBlock, oRow)
    End Sub

    <FieldID("24664")>
    Public Property Currency As String

    <FieldID("24364")>
    Public Property HomeCurrency As String

    <FieldID("24800")>
    Public Property AccountChart As String

    <FieldID("24801")>
    Public Property SubAccounts As String

    <FieldID("24802")>
    Public Property ParkAccount As Integer?

    <FieldID("24803")>
    Public Property OposClearingAccount As Integer?

    <FieldID("24804")>
    Public Property JournalUntil As Date?

    <FieldID("24805")>
    Public Property Regexp As String

    <FieldID("24806")>
    Public Property DebitProc As String

    <FieldID("24807")>
    Public Property SepaCreditorID As String

    <FieldID("24808")>
    Public Property ImportProc As String

    <FieldID("24809")>
    Public Property ExchangeRateSource As String

    <FieldID("24810")>
    Public Property AccountingClient As String

    <FieldID("24811")>
    Public Property CurrencyAdjustmentAccount As Integer?

    ''' <summary>
    ''' Returns this mandator's transaction types keyed by ID. bOnlyOpos also requires field 61816
    ''' to be True, and any nType other than none adds a bit check of field 61010. A duplicate ID
    ''' would make Dictionary.Add throw.
    ''' </summary>
    Public Function GetTransactionTypes(Optional ByVal bOnlyOpos As Boolean = False, Optional ByVal nType As clFondsTransactionType.enAccountingType = clFondsTransactionType.enAccountingType.none) As Dictionary(Of Integer, clFondsTransactionType)
        Dim oList As New Dictionary(Of Integer, clFondsTransactionType)
        Dim oQ As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oQ.AddSimplePart("61999", Key)
        If bOnlyOpos Then oQ.AddSimplePart("61816", True)
        If nType <> clFondsTransactionType.enAccountingType.none Then
            oQ.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("61010"), nType, True))
        End If
        For Each oRow As clRowData In DataBlock.GetDataEngine().GetListNew(BT.Table, oQ).Rows
            Dim oObj As New clFondsTransactionType(DataBlock, oRow)
            oList.Add(oObj.ID, oObj)
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Uses the same filters as GetTransactionTypes, but keeps only types whose key 61000 appears
    ''' among the non-null 61817 values of this mandator's types.
    ''' </summary>
    Friend Function GetOposCompensationTransactionTypes(Optional ByVal nType As clFondsTransactionType.enAccountingType = clFondsTransactionType.enAccountingType.none) As Dictionary(Of Integer, clFondsTransactionType)
        Dim oList As New Dictionary(Of Integer, clFondsTransactionType)
        Dim oQ As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oQ.AddSimplePart("61999", Key)
        If nType <> clFondsTransactionType.enAccountingType.none Then
            oQ.Parts.Add(New clSQLQueryNew.clConditionBitCheck(FieldMap("61010"), nType, True))
        End If
        Dim oQField61817 As New clSQLQueryNew(BT.Table)
        oQField61817.Fields.Add("61817")
        oQField61817.Where.AddSimplePart("61999", Key)
        oQField61817.Where.AddSimplePart("61817", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        oQ.AddSimpleInPart("61000", oQField61817)

        For Each oRow As clRowData In DataBlock.GetDataEngine().GetListNew(BT.Table, oQ).Rows
            Dim oObj As New clFondsTransactionType(DataBlock, oRow)
            oList.Add(oObj.ID, oObj)
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Filters by this mandator's key and by field 61819 being False.
    ''' </summary>
    Public Function GetBuSchluesselList() As clDataEngine.clGetListData
        Dim colWhere As New Collection
        colWhere.Add(New Object() {"61999", Key})
        colWhere.Add(New Object() {"61819", False})
        Return DataBlock.GetDataEngine().GetList(DataBlock, {"61000", "61000", "61001"}, , , , , , colWhere)
    End Function

    Public Function GetVATList() As List(Of KeyValuePair(Of String, String))
        Dim oList = LookupList.GetList("USt")
        ' When no USt lookup list exists, the result is Nothing rather than an empty list.
        If oList Is Nothing Then Return Nothing
        Return oList.ConvertAll(Function(x) New KeyValuePair(Of String, String)(x.Key, x.Caption))
    End Function

    Public Shared Function GetAccountingMandator(ByVal DataBlock As clDataBlock, ByVal strMandator As String) As clAccountingMandator
        ' A cached object may still hold an earlier caller's data block, so it is rebound before
        ' it is returned.
        Dim ret As clAccountingMandator = TryCast(DataBlock.GetDataEngine().Cache.GetCacheEntry("GetAccountingMandator:" & strMandator), clAccountingMandator)
        If ret IsNot Nothing Then
            ret.SetDataBlock(DataBlock)
            Return ret
        End If
        ' On a miss the mandator is loaded and stored under the same cache key, with table ID 24
        ' passed alongside.
        Return DataBlock.GetDataEngine().Cache.GetCacheEntryOrCreate(Of clAccountingMandator)("GetAccountingMandator:" & strMandator, {"24"}, Function() New clAccountingMandator(DataBlock, New clRowIdentifier(strMandator, MN.Table)))
    End Function

    Public Sub CloseNextJournalPeriod()
        JournalUntil = GetNextJournalPeriod()
        Save()
    End Sub

    Public Sub ReOpenLastJournalPeriod()
        ' Example: 31 Mar becomes 28 or 29 Feb before ShiftDateToLastOfMonth. Throws if
        ' JournalUntil has no value.
        JournalUntil = ShiftDateToLastOfMonth(JournalUntil.Value.AddMonths(-1))
        Save()
    End Sub

    Public Function GetNextJournalPeriod() As Date
        Dim dtFist = GetFirstTransactionDate()
        ' With no transactions for this mandator, MinValue is passed on unchanged, and
        ' CloseNextJournalPeriod would store it.
        If dtFist = Date.MinValue Then Return Date.MinValue
        ' Example: with a first transaction on 10 Jan and JournalUntil 31 Mar, this gives 30 Apr,
        ' which ShiftDateToLastOfMonth then adjusts. If JournalUntil is unset or before 10 Jan, 10
        ' Jan itself is passed on.
        Dim dtNext = If(JournalUntil.HasValue AndAlso JournalUntil.Value >= dtFist, JournalUntil.Value.AddMonths(1), dtFist)
        Return ShiftDateToLastOfMonth(dtNext)
    End Function

    Public Function GetFirstTransactionDate() As Date
        ' Takes the earliest 60800 value over rows whose 60999 equals this key, defaulting to
        ' MinValue. GetLastTransactionDate takes the maximum instead.
        Return MakeDate(DataBlock.GetDom("60800", enDOMFunction.DOMMin, clDataEngine.WhereCollectionFactory({"60999", Key}), Date.MinValue))
    End Function

    Public Function GetLastTransactionDate() As Date
        Return MakeDate(DataBlock.GetDom("60800", enDOMFunction.DOMMax, clDataEngine.WhereCollectionFactory({"60999", Key}), Date.MinValue))
    End Function

End Class
