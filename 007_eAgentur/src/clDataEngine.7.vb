' Turns field conditions, domain-function requests and sync flags into SQL text and results for
' the data engine. GetSQLPart formats one condition from a field ID, a value and an operator,
' calling itself for each element of an array value. GetSqlFromDom uses it to build WHERE text
' from condition collections made by the factory helpers, adds a FROM clause and wraps the field
' in an aggregate or ordered pick. GetDom_int runs that SQL through the shared cache before the
' execution layer. The remaining members read include/exclude lists for synchronisation and build
' the export query from its WHERE parts.
Option Compare Text
Imports Microsoft.Data.SqlClient
Imports System.Data.Common
Partial Public Class clDataEngine
    Implements IDisposable

#Region " Helper Functions"



    ''' <summary>
    ''' Puts a clWhereClauseSettings with CombineByOr first, so GetSqlFromDom joins every following
    ''' condition with OR; each array is {fieldID, value} or {fieldID, value, operator}, where the
    ''' operator is read through MakeInt.
    ''' </summary>
    Public Shared Function WhereAnyCollectionFactory(ParamArray vParams As String()()) As Collection
        Dim oCol As New Collection
        oCol.Add(New clWhereClauseSettings() With {.CombineByOr = True})
        For Each X As String() In vParams
            oCol.Add(X)
        Next
        Return oCol
    End Function

    ''' <summary>
    ''' Nothing gives False; an empty string passes because the loop never runs, and any character
    ''' outside 0-9, a-f or A-F fails.
    ''' </summary>
    Private Shared Function IsHexDigits(strValue As String) As Boolean
        If strValue Is Nothing Then Return False
        For Each c As Char In strValue
            If Not Uri.IsHexDigit(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the same condition collection without a settings entry, so GetSqlFromDom joins its
    ''' conditions with AND.
    ''' </summary>
    Public Shared Function WhereCollectionFactory(ParamArray vParams As String()()) As Collection
        Dim oCol As New Collection
        For Each X As String() In vParams
            oCol.Add(X)
        Next
        Return oCol
    End Function
#End Region

#Region "Core Functions"
    ''' <summary>
    ''' Returns either "field operator value" or, with bJustValue, only the formatted value; the
    ''' field SQL is looked up only when lDataType is -1, so a caller passing a data type gets an
    ''' empty field part.
    ''' </summary>
    Public Shared Function GetSQLPart(strFieldID As String,
    strFieldValue As Object,
    Optional bJustValue As Boolean = False,
    Optional lOperator As enClause_Operator = enClause_Operator.Clause_Equals,
    Optional lDataType As Integer = -1) As String


        Dim clOut As String = ""
        Dim clValueSQL As String = ""
        Dim clOpSQL As String
        Dim i As Integer
        ' The NOT modifier is a flag bit: it is noted here and stripped on the next line, so later
        ' operator checks compare against plain operator values and " NOT " is prefixed at the
        ' very end.
        Dim bNot As Boolean = ((lOperator And enClause_Operator.Modifier_NOT) = enClause_Operator.Modifier_NOT)
        Dim bHasBrakets As Boolean = False
        lOperator = lOperator And (Not enClause_Operator.Modifier_NOT)

        Dim oFieldEntry As FieldMap.Entry = Nothing
        'If we don't know the field type, use our SQL
        'It will include mutliple code lists
        If lDataType = -1 Then

            oFieldEntry = mdGlobals.FieldMap.Item(strFieldID.ToUpper)
            lDataType = oFieldEntry.FieldType
            ' For IN on int, float or string fields the field expression is written twice, "field
            ' IS NOT NULL AND field", so the IN operator text follows the second copy and the
            ' whole part is bracketed later.
            If lOperator = enClause_Operator.Clause_IN AndAlso (lDataType = enFieldType.enInt OrElse lDataType = enFieldType.enFloat OrElse lDataType = enFieldType.enString) Then
                clOut = oFieldEntry.GetSQL & " IS NOT NULL AND " & oFieldEntry.GetSQL()
                bHasBrakets = True
            Else
                clOut = oFieldEntry.GetSQL
            End If
        End If

        ' Values that IsBad rejects become an empty string, which the type branches below turn
        ' into NULL or an empty literal.
        If IsBad(strFieldValue) Then strFieldValue = ""

        'Handle Arrays
        Dim oCalcT As clCalcTerms = Nothing
        Dim strTerm As String
        ' Array elements are formatted by recursive calls with bJustValue and the default Equals
        ' operator, so each element gets plain value formatting for the same field.
        If IsArray(strFieldValue) Then
            Dim rgValues() As Object = strFieldValue
            For i = LBound(rgValues) To UBound(rgValues)
                Select Case lOperator
                    Case enClause_Operator.Clause_IN
                        ' IN joins every element with " ,"; for int values 1 and 2 this yields " 1
                        ' , 2 ", which becomes "( 1  , 2 )" further down.
                        If i > LBound(rgValues) Then clValueSQL &= " ,"
                        clValueSQL &= GetSQLPart(strFieldID, rgValues(i), True)
                    ' BETWEEN uses only the first two elements as "low AND high"; any further
                    ' elements are ignored.
                    Case enClause_Operator.Clause_Between
                        If i = LBound(rgValues) Then
                            clValueSQL = GetSQLPart(strFieldID, rgValues(i), True)
                        ElseIf i = LBound(rgValues) + 1 Then
                            clValueSQL &= " AND " & GetSQLPart(strFieldID, rgValues(i), True) & " "
                        End If
                End Select
            Next
        ElseIf TypeOf (strFieldValue) Is ISQL Then
            'For raw SQL
            clValueSQL = CType(strFieldValue, ISQL).GetSQL()
        Else
            Select Case lDataType
                Case enFieldType.enString, enFieldType.enMemo, enFieldType.enAutoCounterXP
                    'Check for NULL Operator
                    If (lOperator = enClause_Operator.Clause_IS AndAlso String.IsNullOrEmpty(MakeText(strFieldValue))) Then
                        clValueSQL = "NULL"
                        Exit Select
                    End If

                    'Encode Data...
                    If Not oFieldEntry Is Nothing AndAlso oFieldEntry.EncodeData = False Then
                        ' Without encoding, single quotes are doubled so the value stays inside
                        ' the N'...' literal; the operator-specific prefix and postfix text sits
                        ' inside the quotes around the value.
                        clValueSQL = "N'" & TransformSQLOpParamPrefix(lOperator) & MakeText(strFieldValue).Replace("'", "''") & TransformSQLOpParamPostfix(lOperator) & "' "
                    Else
                        clValueSQL = "N'" & TransformSQLOpParamPrefix(lOperator) & Encode(MakeText(strFieldValue)) & TransformSQLOpParamPostfix(lOperator) & "' "
                    End If
                Case enFieldType.enInt, enFieldType.enFloat, enFieldType.enAutoCounterInt
                    ' Catch null
                    If strFieldValue Is Nothing Then
                        clValueSQL = " NULL "
                        Exit Select
                    ElseIf String.IsNullOrEmpty(strFieldValue.ToString()) Then
                        clValueSQL = " NULL "
                        Exit Select
                    End If
                    ' For a bit test the same integer appears on both sides of "=" after the
                    ' operator text; Str puts a leading space before positive numbers, so 4 gives
                    ' " 4 =  4 ".
                    If lDataType = enFieldType.enInt AndAlso lOperator = enClause_Operator.Clause_BitSet Then
                        clValueSQL = Str(MakeInt(strFieldValue)) & " = " & Str(MakeInt(strFieldValue)) & " "
                    Else
                        ' Str always writes a period as the decimal separator whatever the
                        ' culture, so 2.5 becomes " 2.5 " in the SQL.
                        clValueSQL = Str(MakeDouble(strFieldValue)) & " "
                    End If

                Case enFieldType.enBool
                    If MakeBool(strFieldValue) Then
                        clValueSQL = DBLayer.SQLTrueValue()
                    Else
                        ' False with IS becomes NULL, so the condition reads "field IS NULL"
                        ' instead of comparing with the false value.
                        If lOperator = enClause_Operator.Clause_IS Then
                            clValueSQL = " NULL "
                        Else
                            clValueSQL = DBLayer.SQLFalseValue()
                        End If
                    End If
                ' Nothing, empty text and the GetNoDate value all become NULL before any date
                ' formatting is tried.
                Case enFieldType.enDate, enFieldType.enTimeStamp
                    ' Catch Null dates
                    If strFieldValue Is Nothing Then
                        clValueSQL = " NULL "
                        Exit Select
                    ElseIf String.IsNullOrEmpty(strFieldValue.ToString()) Then
                        clValueSQL = " NULL "
                        Exit Select
                    ElseIf MakeDate(strFieldValue) = GetNoDate() Then
                        clValueSQL = " NULL "
                        Exit Select
                    End If

                    If Left(MakeText(strFieldValue), 1) = "@" AndAlso Not bJustValue Then
                        strTerm = Mid(MakeText(strFieldValue), 2)
                        bJustValue = True
                        oCalcT.SetByTerm(strTerm, False)
                        clValueSQL = " ((" & GetSQLPart(strFieldID, oCalcT.LastDate, False, enClause_Operator.Clause_EqualorLess) & ") AND (" & GetSQLPart(strFieldID, oCalcT.FirstDate, False, enClause_Operator.Clause_EqualorGreater) & ")) "
                    Else
                        clValueSQL = DBLayer.SQLDateValue(strFieldValue)
                    End If
                ' clBLOB values are written as a 0x hex literal; any other non-array value must
                ' already be hex text or an ArgumentException is thrown.
                Case enFieldType.enBLOB
                    If TypeOf (strFieldValue) Is clBLOB Then
                        clValueSQL = "0x" & CType(strFieldValue, clBLOB).HexString & " "
                    ElseIf IsArray(strFieldValue) Then
                        Dim oBLOB As New clBLOB
                        oBLOB.BinaryData = strFieldValue
                        clValueSQL = "0x" & oBLOB.HexString & " "
                    Else
                        Dim strHex As String = MakeText(strFieldValue)
                        If Not IsHexDigits(strHex) Then
                            Throw New ArgumentException("Binary value must consist of hexadecimal digits.", NameOf(strFieldValue))
                        End If
                        clValueSQL = "0x" & strHex & " "
                    End If
            End Select
        End If
        clOpSQL = TransformSQLOp(lOperator)

        ' The IN value list is bracketed here, after both the array and raw-SQL paths have
        ' produced their text.
        If lOperator = enClause_Operator.Clause_IN Then
            clValueSQL = "(" & clValueSQL & ")"
        End If

        ' With bJustValue the field and operator are left out, which is how the recursive array
        ' calls get just their formatted values.
        If bJustValue Then
            GetSQLPart = clValueSQL
        Else
            GetSQLPart = clOut & " " & clOpSQL & " " & clValueSQL
            If bHasBrakets Then
                GetSQLPart = "( " & GetSQLPart & ")"
            End If
        End If
        If bNot Then
            GetSQLPart = " NOT " & GetSQLPart
        End If

    End Function

    ''' <summary>
    ''' Overloads differ only in the condition form (none, WHERE text, condition collection or row
    ''' identifier), and all run through GetDom_int.
    ''' </summary>
    Public Shared Function GetDom(DataBlock As clDataBlock, strFieldID As String, lFunction As enDOMFunction, Optional bThrowErrors As Boolean = True, Optional strSortFieldID As String = Nothing) As Object
        Return GetDom_int(DataBlock, strFieldID, lFunction, strSortFieldID, "", Nothing, bThrowErrors)
    End Function

    Public Shared Function GetDom(DataBlock As clDataBlock, strFieldID As String, lFunction As enDOMFunction, clWhere As String, Optional oDefault As Object = Nothing, Optional bThrowErrors As Boolean = True, Optional strSortFieldID As String = Nothing) As Object
        Return GetDom_int(DataBlock, strFieldID, lFunction, strSortFieldID, clWhere, oDefault, bThrowErrors)
    End Function

    Public Shared Function GetDom(DataBlock As clDataBlock, strFieldID As String, lFunction As enDOMFunction, clWhere As Collection, Optional oDefault As Object = Nothing, Optional bThrowErrors As Boolean = True, Optional strSortFieldID As String = Nothing) As Object
        Return GetDom_int(DataBlock, strFieldID, lFunction, strSortFieldID, clWhere, oDefault, bThrowErrors)
    End Function

    ''' <summary>
    ''' Builds two equality conditions, key field equal to the row key and owner field equal to the
    ''' row owner, joined with AND because there is no settings entry.
    ''' </summary>
    Public Shared Function GetDom(DataBlock As clDataBlock, strFieldID As String, lFunction As enDOMFunction, oRI As clRowIdentifier, Optional bThrowErrors As Boolean = True) As Object
        Dim oWhere As New Collection
        oWhere.Add(New String() {oRI.Table.KeyField.FieldID, oRI.Key})
        oWhere.Add(New String() {oRI.Table.OwnerField.FieldID, oRI.Owner})
        Return GetDom_int(DataBlock, strFieldID, lFunction, Nothing, oWhere, Nothing, bThrowErrors)
    End Function


    ''' <summary>
    ''' The generated SQL text is the cache key, so identical requests after the first are served
    ''' from moCache without touching the database.
    ''' </summary>
    Friend Shared Function GetDom_int(DataBlock As clDataBlock, strFieldID As String, lFunction As enDOMFunction, strSortFieldID As String, clWhere As Object, Optional oDefault As Object = Nothing, Optional bThrowErrors As Boolean = True) As Object
        Dim colTablesUsed As List(Of String) = Nothing
        ' colTablesUsed is filled by reference inside GetSqlFromDom and stored with the cache
        ' entry below.
        Dim strSQL As String = GetSqlFromDom(DataBlock, strFieldID, lFunction, strSortFieldID, clWhere, colTablesUsed, oDefault, bThrowErrors, True)
        Dim dataEngine As clDataEngine = DataBlock.GetDataEngine

        Dim SQLResult = moCache.GetCacheEntry(strSQL)
        If (SQLResult Is Nothing) Then
            ' With bThrowErrors False the plain ExecuteScalar call is used; otherwise the throwing
            ' variant passes database errors to the caller.
            If (bThrowErrors = False) Then
                SQLResult = dataEngine.ExecLayer.ExecuteScalar(strSQL)
            Else
                SQLResult = dataEngine.ExecLayer.ExecuteScalarThrowingErrors(strSQL)
            End If
            Trace("GetDOM", strSQL)
            moCache.AddCacheEntry(strSQL, colTablesUsed, SQLResult)
        Else
            Trace("GetDOM from Cache", strSQL)
        End If
        ' The default replaces the result only when the result is bad and the default itself is
        ' not bad; cached results pass through the same check.
        If IsBad(SQLResult) AndAlso Not IsBad(oDefault) Then
            Return oDefault
        Else
            'Return the result of the SqlResult
            Return SQLResult
        End If
    End Function


    ''' <summary>
    ''' Builds the SQL statement for a domain function and returns the tables used; bIncludeOrderBy adds the ORDER BY
    ''' </summary>
    ''' <param name="DataBlock"></param>
    ''' <param name="strFieldID"></param>
    ''' <param name="lFunction"></param>
    ''' <param name="strSortFieldID"></param>
    ''' <param name="clWhere"></param>
    ''' <param name="oTables"></param>
    ''' <param name="oDefault"></param>
    ''' <param name="bThrowErrors"></param>
    ''' <param name="bIncludeOrderBy"></param>
    ''' <returns></returns>
    Private Shared Function GetSqlFromDom(DataBlock As clDataBlock, strFieldID As String, lFunction As enDOMFunction, strSortFieldID As String, clWhere As Object, ByRef oTables As List(Of String), oDefault As Object, bThrowErrors As Boolean, bIncludeOrderBy As Boolean) As String

        Dim strWhere As String = ""
        Dim strSQL As String
        ' Indexed by the numeric value of lFunction in the generic branch, so the order of these
        ' names must match the enum.
        Dim strDOMFunctionNames() As String = {"sum", "min", "max", "first", "count", "last", "all", "csv"}
        Dim strTablesUsed() As String
        Dim oFieldEntry As FieldMap.Entry = DataBlock.FieldMap(strFieldID)
        Dim dataEngine As clDataEngine = DataBlock.GetDataEngine
        Dim strFieldName As String = oFieldEntry.RealFieldName
        Dim strKeyName As String = oFieldEntry.Table.KeyField.RealFieldName
        Dim strLink As String = " AND "
        If TypeOf clWhere Is Collection Then
            With CType(clWhere, Collection)
                ' Slot 0 holds the target field ID and slot i the field ID of condition i, giving
                ' ParseFromClause every field whose table must appear in FROM; a settings entry
                ' leaves its slot empty.
                ReDim strTablesUsed(0 To .Count)
                strTablesUsed(0) = strFieldID
                For i As Integer = 1 To .Count
                    If TypeOf .Item(i) Is clWhereClauseSettings Then
                        ' The link is switched when the settings entry is reached, so it affects
                        ' only conditions joined after it; the factory places it first for that
                        ' reason.
                        If CType(.Item(i), clWhereClauseSettings).CombineByOr = True Then
                            strLink = " OR "
                        End If
                    Else
                        If strWhere.Length > 0 Then
                            strWhere &= strLink
                        End If
                        Dim vParams() As Object = .Item(i)
                        ' Three-element conditions pass their third element as the operator;
                        ' two-element ones use GetSQLPart's default Equals.
                        If UBound(vParams) > 1 Then
                            strWhere &= GetSQLPart(MakeText(vParams(0)), vParams(1), False, MakeInt(vParams(2)))
                        Else
                            strWhere &= GetSQLPart(MakeText(vParams(0)), vParams(1))
                        End If
                        strTablesUsed(i) = MakeText(vParams(0))
                    End If
                Next
            End With
        Else
            'Use only the ID
            ReDim strTablesUsed(0)
            strTablesUsed(0) = strFieldID
            ' A row identifier produces its own condition SQL; any other non-collection value is
            ' treated as WHERE text for ParseWhereClause.
            If TypeOf clWhere Is clRowIdentifier Then
                Dim clSQL As New clSQLQueryNew.clConditionRowIdentifier(CType(clWhere, clRowIdentifier))
                strWhere = clSQL.GetSQL()
            Else
                strWhere = ParseWhereClause(DataBlock, CStr(clWhere), Nothing, Nothing)
            End If
        End If

        Dim strFrom As String = dataEngine.ParseFromClause(strTablesUsed, oTables)
        Dim strParseOut As String = ""
        ' Negation is a flag at or above DOMNegate; it becomes a leading "-" on the selected
        ' expression and is removed so the Select Case sees the base function.
        If lFunction >= enDOMFunction.DOMNegate Then
            strParseOut = "-"
            lFunction = CType(lFunction And (Not enDOMFunction.DOMNegate), enDOMFunction)
        End If

        Dim strOrderBy As String = ""
        Dim strTop As String = ""
        ' Only the ordered functions get an ORDER BY, on the sort field if given, else the key
        ' column; First sorts ascending, Last descending.
        Select Case lFunction
            Case enDOMFunction.DOMFirst, enDOMFunction.DOMLast, enDOMFunction.DOMCsv, enDOMFunction.DOMAll
                If bIncludeOrderBy Then
                    strOrderBy = " ORDER BY "
                    If IsNotEmpty(strSortFieldID) Then
                        strOrderBy &= DataBlock.FieldMap(strSortFieldID).GetSQL()
                    Else
                        strOrderBy &= strKeyName
                    End If
                    If lFunction = enDOMFunction.DOMFirst Then
                        strOrderBy &= " ASC"
                    ElseIf lFunction = enDOMFunction.DOMLast Then
                        strOrderBy &= " DESC"
                    End If
                    ' Both DBLayer.SQLTop(1) and DBLayer.SQLLimit(1) are built; the top text is
                    ' placed only in the First and Last SELECT, while the limit text rides on the
                    ' ORDER BY string.
                    strTop = DBLayer.SQLTop(1)
                    strOrderBy = strOrderBy & " " & vbCrLf & DBLayer.SQLLimit(1)
                End If
        End Select




        If lFunction = enDOMFunction.DOMFirst OrElse lFunction = enDOMFunction.DOMLast Then
            strSQL = "SELECT " & strTop & " " & strParseOut & oFieldEntry.GetSQL() & " FROM " & strFrom

        ElseIf lFunction = enDOMFunction.DOMCountDistinct Then
            ' Count distinct has no entry in the names array, so it gets its own SELECT text.
            strSQL = "SELECT " & strParseOut & "count(DISTINCT " & strFieldName & ") FROM " & strFrom
        ElseIf lFunction = enDOMFunction.DOMAll Then
            strSQL = "SELECT " & strFieldName & " FROM " & strFrom
        ElseIf lFunction = enDOMFunction.DOMCsv Then
            ' Every non-empty value is concatenated with a leading comma through FOR XML PATH(''),
            ' and STUFF removes the first character, the extra comma; WHERE and ORDER BY go inside
            ' the subquery.
            strSQL = "SELECT STUFF((SELECT ',' + " & strFieldName & " FROM " & strFrom & " WHERE " & strFieldName & " != '' "
            If IsNotEmpty(strWhere) Then
                strSQL &= " AND (" & strWhere & ")"
            End If
            ' Without a built ORDER BY the list is sorted by the field itself, so the CSV order
            ' stays stable.
            If String.IsNullOrEmpty(strOrderBy) Then
                strOrderBy = " ORDER BY " & strFieldName
            End If
            strSQL &= strOrderBy & " FOR XML PATH ('')), 1, 1, '')"
            ' Cleared so the WHERE and ORDER BY already inside the subquery are not appended again
            ' to the outer SELECT.
            strWhere = ""
            strOrderBy = ""
        Else
            'Some unusual statement
            strSQL = "SELECT " & strParseOut & strDOMFunctionNames(lFunction) & "(" & strFieldName & ") FROM " & strFrom
        End If

        If IsNotEmpty(strWhere) Then
            strSQL = strSQL & " WHERE " & strWhere
        End If
        strSQL = strSQL & strOrderBy
        Return strSQL
    End Function

    ''' <summary>
    ''' A leading "-" adds the negate flag by recursion, and only the text before the first "+"
    ''' selects the function, so "-DMax+x" gives DOMNegate Or DOMMax; an empty name means First and
    ''' unknown names fall back to Sum.
    ''' </summary>
    Friend Shared Function GetDomFunction(strDomFunction As String) As enDOMFunction
        If strDomFunction.StartsWith("-"c) Then
            Return enDOMFunction.DOMNegate Or GetDomFunction(strDomFunction.Substring(1))
        End If
        Select Case strDomFunction.Split("+"c)(0).ToUpper
            Case "DSUM" : Return enDOMFunction.DOMSum
            Case "DMIN" : Return enDOMFunction.DOMMin
            Case "DMAX" : Return enDOMFunction.DOMMax
            Case "DFIRST", "" : Return enDOMFunction.DOMFirst
            Case "DLAST" : Return enDOMFunction.DOMLast
            Case "DCOUNT" : Return enDOMFunction.DOMCount
            Case "DCOUNTDISTINCT" : Return enDOMFunction.DOMCountDistinct
            Case "DALL" : Return enDOMFunction.DOMAll
            Case "DCSV" : Return enDOMFunction.DOMCsv
            Case Else
                Return enDOMFunction.DOMSum
        End Select

    End Function


    ''' <summary>
    ''' Reads distinct pairs of the no-sync flag and PR_Owner; a true flag puts the owner on the
    ''' exclude list, anything else on the include list, so an owner with rows of both kinds lands
    ''' on both lists.
    ''' </summary>
    Public Function GetSyncProductsList() As clIncludeExcludeLists
        Dim oList As New clIncludeExcludeLists
        Using Reader As DbDataReader = Me.GetDataReaderFromQuery("Select DISTINCT " & mdGlobals.FieldMap(xtbl.PR.NichtSynchronisieren).RealFieldName & ", PR_Owner FROM " & xtbl.PR.Table.SQLTableName, True)
            While Reader.Read
                If MakeBool(Reader.GetValue(0)) Then
                    oList.moExcludeList.Add(Reader.GetString(1))
                Else
                    oList.moIncludeList.Add(Reader.GetString(1))
                End If
            End While
        End Using
        Return oList
    End Function

    ''' <summary>
    ''' Same include/exclude split as the product list, keyed by MO_ID and the mandator's
    ''' DontSynchronize flag.
    ''' </summary>
    Public Function GetSyncMandatorsList() As clIncludeExcludeLists
        Dim oList As New clIncludeExcludeLists
        Using Reader As DbDataReader = Me.GetDataReaderFromQuery("SELECT DISTINCT " & mdGlobals.FieldMap(xtbl.MO.DontSynchronize).RealFieldName & ", MO_ID FROM " & xtbl.MO.Table.SQLTableName, True)
            While Reader.Read
                If MakeBool(Reader.GetValue(0)) Then
                    oList.moExcludeList.Add(Reader.GetString(1))
                Else
                    oList.moIncludeList.Add(Reader.GetString(1))
                End If
            End While
        End Using
        Return oList
    End Function

#End Region

#Region "Table Export"


    ''' <summary>
    ''' The main filter and the deleted-rows filter are built separately and handed to
    ''' GetExportTableQueryCore; the record limit applies only when bOnlyChanged is set, otherwise 0
    ''' is passed.
    ''' </summary>
    Friend Function GetExportTableQuery(strTableID As String, bOnlyChanged As Boolean, strUser As String, bDeleted As Boolean, lMaxRecords As Integer, strAdditionalWhere As String, bCheckReferences As Boolean, dtOnlyModifiedBefore As Date?, lstOutSelectFieldIDs As List(Of FieldMap.Entry), Optional eEncodeForXml As enEncodeForXml = enEncodeForXml.EnableWhenPossible) As String

        Dim strWhere = GetExportTableQueryWhere(strTableID, bOnlyChanged, strUser, bDeleted, strAdditionalWhere, bCheckReferences, dtOnlyModifiedBefore)

        Return GetExportTableQueryCore(strTableID,
                          strWhere,
                          GetDeletedWhere(bDeleted),
                          strUser,
                          bDeleted,
                          If(bOnlyChanged, lMaxRecords, 0),
                          lstOutSelectFieldIDs,
                          eEncodeForXml)

    End Function


#End Region

End Class
