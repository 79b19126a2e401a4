''' <summary>
''' Row object for table "39" holding a sales quota whose fields map to column IDs through FieldID
''' attributes. CheckRemainingQuota builds two nested queries from the quota's own Product, validity
''' dates and identifier. It then subtracts the summed field 20006 of matching VT rows from Value.
''' </summary>
<TableID("39")>
Public Class clSalesQuota
    Inherits clRowObjectsBase

    Sub New()
    End Sub

    Sub New(ByVal DataBlock As clDataBlock)
        MyBase.New(DataBlock)
    End Sub

    Sub New(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        MyBase.New(DataBlock, oRI)
    End Sub

    Sub New(ByVal DataBlock As clDataBlock, ByVal oRow As clRowData)
        MyBase.New(DataBlock, oRow)
    End Sub

    <FieldID("39800")>
    Public Property Value As Decimal

    <FieldID("39650")>
    Public Property BeNr As String

    <FieldID("39621")>
    Public Property Product As String

    <FieldID("39629")>
    Public Property Tariff As String

    <FieldID("39801")>
    Public Property ValueWish As Decimal?

    <FieldID("39802")>
    Public Property ValidFrom As Date?

    <FieldID("39803")>
    Public Property ValidUntil As Date?

    <FieldID("39804")>
    Public Property Priority As Integer?

    <FieldID("39805")>
    Public Property EnforceSalesQuota As Boolean

    Public Function CheckRemainingQuota(Optional strVertragsNr As String = Nothing) As Decimal
        ' The inner query selects C4800 from the LK table for links of the sales-quota type that
        ' point at this quota (matched on C4805, C4807 and C4806) and carry the same product.
        Dim oSQb As New clSQLQueryNew(xtbl.LK.Table, enSqlFlags.None)
        oSQb.Fields.Add("C4800")
        oSQb.Where.AddSimplePart("C4808", clLink.enLinktype.enLink_enSalesQuota)
        oSQb.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(Identifier, "C4805", "C4807", "C4806"))
        oSQb.Where.AddSimplePart("C4802", Product)
        ' The optional number is excluded in both queries, so the caller's own record is not
        ' counted against the quota.
        If IsNotEmpty(strVertragsNr) Then
            oSQb.Where.AddSimplePart("C4800", strVertragsNr, enClause_Operator.Clause_NotEqual)
        End If

        Dim oSqlSum As New clSQLQueryNew(enSqlFlags.None)
        oSqlSum.GroupBy.Add("20999")
        oSqlSum.From.Table = xtbl.VT.Table
        oSqlSum.Fields.Add(New clSQLQueryNew.clGroupFunctionField("20006", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMSum, ""))
        oSqlSum.Where.AddSimplePart("20999", Product)
        If IsNotEmpty(strVertragsNr) Then
            oSqlSum.Where.AddSimplePart("20000", strVertragsNr, enClause_Operator.Clause_NotEqual)
        End If
        ' Open bounds stay unfiltered; with both dates set, 20021 must lie between them inclusive.
        If ValidFrom.HasValue Then
            oSqlSum.Where.AddSimplePart("20021", ValidFrom, enClause_Operator.Clause_EqualorGreater)
        End If
        If ValidUntil.HasValue Then
            oSqlSum.Where.AddSimplePart("20021", ValidUntil, enClause_Operator.Clause_EqualorLess)
        End If
        ' Rows with 20021 unset are always excluded, and only rows whose 20800 is unset are
        ' summed.
        oSqlSum.Where.AddSimplePart("20021", Nothing, (enClause_Operator.Clause_IS Or enClause_Operator.Modifier_NOT))
        oSqlSum.Where.AddSimplePart("20800", Nothing, enClause_Operator.Clause_IS)

        oSqlSum.Where.AddSimpleInPart("20000", oSQb)
        ' Remaining quota is Value minus the sum, so Value 1000 with a summed 350 gives 650.
        Return Value - MakeDecimal(DataBlock.GetDataEngine().GetValueFromQuery(oSqlSum, False, Nothing, True), Nothing)

    End Function

End Class
