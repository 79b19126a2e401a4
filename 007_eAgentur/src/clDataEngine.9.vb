' Builds SQL WHERE text from a compact condition syntax, derives FROM or JOIN text from the table
' prefixes of field IDs, returns counter values, clears a table's changed flag and runs queries
' through the instance's ExecLayer. ParseWhereClause splits a condition string into optionally
' negated, parenthesized groups joined by &, +, | or ?, and hands each group to
' ParseSimpleWhereClause, which calls back into ParseWhereClause when a group is itself wrapped in
' parentheses. Field values named in conditions are read from the DataBlock passed in, and one
' arrObjects list is shared by all groups of a call. The query helpers all turn their query object
' into SQL text the same way before calling ExecLayer. Option Compare Text makes the = comparisons
' and Select Case matches on strings here case-insensitive.
Option Compare Text
Imports eAgentur.mdLogging
Imports garveLin.mdFieldmap
Imports System.Text.RegularExpressions
Imports System.Text
Imports eAgentur.mdSQL
Imports eAgentur.mdTraceTime
Imports System.Data.Common
Imports eAgentur.mdConstantsComplex

Partial Public Class clDataEngine
    Implements IDisposable

#Region "static"

    '******************************************************************************************************************************
    '*********************************************** Generating Select / Option Statements ****************************************
    '******************************************************************************************************************************

    Public Shared Function ParseWhereClause(DataBlock As clDataBlock, strWhere As String, Optional ByRef colReturnWhere As Collection = Nothing, Optional ByRef arrObjects As List(Of clRowData.clFieldData) = Nothing) As String
        ' Without any parenthesis there is nothing to group, so the whole string goes straight to
        ' the simple parser.
        If strWhere Is Nothing OrElse Not strWhere.Contains("("c) Then Return ParseSimpleWhereClause(DataBlock, strWhere, colReturnWhere, arrObjects)
        Dim sb As New StringBuilder
        ' Each match is an optional "!", then either a parenthesized group (quoted text may
        ' contain any character) or a run up to the next |, & or +, and then the operator or the
        ' end of the string. For example, "(A,1|B,2)&!(C,3)" gives the group "A,1|B,2" with op
        ' "&", then a negated group "C,3" with op empty, which produces "(…) AND NOT (…)".
        Dim rx As New Regex("(?<notcondition>!)?(\((?<dompart>('.*?'|[^'])*?)\)|(?<dompart>(('.*?'|[^\|\&\+])*)))(?<op>\||\?|&|$|\+)")
        For Each m As Match In rx.Matches(strWhere)
            ' The regex can produce empty matches, for example at the end of the input, and these
            ' must not add a group.
            If String.IsNullOrEmpty(m.Groups("dompart").Value) Then Continue For
            Dim bIsNotCondition As Boolean = IsNotEmpty(m.Groups("notcondition").Value)
            Dim nextReturnValue As Collection = Nothing
            ' Each group gets a fresh result collection, and its condition arrays are then merged
            ' into the caller's collection. arrObjects is passed through, so fields collected by
            ' earlier groups can be matched by "@" references in later ones.
            Dim stmt As String = ParseSimpleWhereClause(DataBlock, m.Groups("dompart").Value, nextReturnValue, arrObjects)
            If colReturnWhere Is Nothing Then
                colReturnWhere = nextReturnValue
            Else
                For Each obj In nextReturnValue
                    colReturnWhere.Add(obj)
                Next
            End If
            If Not String.IsNullOrEmpty(stmt) Then
                If bIsNotCondition Then sb.Append("NOT ")
                sb.Append("("c)
                sb.Append(stmt)
                sb.Append(")"c)

                ' The final group's op is the empty end-of-string match, so no trailing AND or OR
                ' is written. A group whose statement comes back empty also adds no operator.
                Select Case m.Groups("op").Value
                    Case "&", "+"
                        sb.Append(" AND ")
                    Case "|", "?"
                        sb.Append(" OR ")
                End Select
            End If
        Next
        Return sb.ToString
    End Function

    Public Shared Function ParseSimpleWhereClause(DataBlock As clDataBlock, strWhere As String, Optional ByRef colReturnWhere As Collection = Nothing, Optional ByRef arrObjects As List(Of clRowData.clFieldData) = Nothing) As String
        ' When IsBad rejects the input, Nothing is returned and colReturnWhere and arrObjects stay
        ' untouched.
        If IsBad(strWhere) Then Return Nothing

        ' A string that starts with an optional "!" and "(" and ends with ")" is treated as
        ' grouped and goes back to ParseWhereClause, which makes the two functions mutually
        ' recursive.
        If Regex.Match(strWhere, "^\!?\(.*\)$").Success Then Return ParseWhereClause(DataBlock, strWhere, colReturnWhere, arrObjects)

        Dim oActTerm As clCalcTerms = CurrentCalcTerm()
        Dim strReturn As String = ""      'wird auf den Return returniert

        ' vCompare holds the individual conditions, and vWhereLogic holds the connector text that
        ' is placed after each one when the result is assembled below.
        Dim vCompare() As String = SplitDomConditionParts(strWhere)
        Dim vWhereLogic() As String = GetParseWhereClauseLogics(strWhere, vCompare)


        If colReturnWhere Is Nothing Then colReturnWhere = New Collection
        If arrObjects Is Nothing Then arrObjects = New List(Of clRowData.clFieldData)
        For Each strCompare In vCompare
            ' Each condition is stored as an Object array in one of four shapes: {field, value,
            ' operator}, {field, value} for equality, {clConditionComplex}, or {ready SQL text}.
            ' The final loop turns each shape into SQL.
            Dim arrNewWhere() As Object = Nothing
            ' A condition without a comma is a bare field ID. If the global FieldMap knows it, its
            ' current DataBlock value is compared for equality and the field is recorded in
            ' arrObjects. Any exception here is swallowed, so that condition adds nothing.
            If InStr(1, strCompare, ",", CompareMethod.Text) = 0 Then
                'Einfacher Where-Ausdruck:
                Try
                    If mdGlobals.FieldMap.ContainsKey(strCompare) Then
                        Dim oField = DataBlock(strCompare)
                        arrObjects.Add(oField)
                        arrNewWhere = {strCompare, oField.Value}
                    End If
                Catch ex As Exception

                End Try
            Else
                'Komplexerer Where-Ausdruck - Mode festlegen:
                Dim vCompare2() As String = clStrUtil.SplitWithDelimAndQuote(strCompare, ",", """", Nothing)
                Dim strFieldid As String = MakeText(vCompare2(0))
                Dim strMode As String = If(vCompare2.Length < 2, Nothing, MakeText(vCompare2(1)))
                Dim strModeLow As String = strMode?.ToLower
                ' When the mode is a double-quoted literal, strModeLow is blanked so the literal
                ' can never match one of the keyword cases below.
                If strCompare.StartsWith(strFieldid & ",""") Then strModeLow = ""

                Select Case vCompare2.Length
                    Case 1
                        ' A single part despite the comma, for example when the comma sat inside
                        ' quotes, compares the field with the empty string.
                        arrNewWhere = {strFieldid, ""}
                    Case 2
                        Select Case strModeLow
                            Case "interm"                                                  ' Fall "intermediate"
                                ' "interm" keeps values from the current calculation term's
                                ' FirstDate to its LastDate, with both ends included.
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, oActTerm.LastDate, False, Clause_EqualorLess, -1) & " AND " & GetSQLPart(strFieldid, oActTerm.FirstDate, False, Clause_EqualorGreater, -1) & ") "}
                            Case "intermnull"                                              ' Fall "intermediate or empty"
                                arrNewWhere = {" ((" & GetSQLPart(strFieldid, oActTerm.LastDate, False, Clause_EqualorLess, -1) & " AND " & GetSQLPart(strFieldid, oActTerm.FirstDate, False, Clause_EqualorGreater, -1) & ") OR (" & GetSQLPart(strFieldid, DBNull.Value, False, Clause_Is, -1) & ")) "}
                            Case "currenttransaction"                                      ' Fall aktuelles Bewegungsdatum
                                arrNewWhere = {strFieldid, CurrentTransaction}
                            Case "currentsolltransaction"                               ' Fall aktuelles Bewegungsdatum
                                arrNewWhere = {strFieldid, CurrentSollTransaction}
                            Case "currenttodos"                                         ' Fall aktuelle Todos
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, CurrentToDos, False, Clause_IN, -1) & ") "}
                            Case "usernull"                                            ' Fall aktueller Benutzer oder kein Benutzer
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, User.LogonUserID, False, Clause_Equals, -1) & " OR " & GetSQLPart(strFieldid, Nothing, False, Clause_Is, -1) & " OR " & GetSQLPart(strFieldid, "", False, Clause_Equals, -1) & ") "}
                            Case "user"
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, User.LogonUserID, False, Clause_Equals, -1) & ") "}
                            Case "!user"
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, User.LogonUserID, False, Clause_NotEqual, -1) & ") "}
                            Case "userorgroupornull"
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, User.LogonUserID, False, Clause_Equals, -1) & " OR " & GetSQLPart(strFieldid, User.Groups, False, Clause_IN, -1) & " OR " & GetSQLPart(strFieldid, Nothing, False, Clause_Is, -1) & " OR " & GetSQLPart(strFieldid, "", False, Clause_Equals, -1) & ")"}
                            Case "null"
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, DBNull.Value, False, Clause_Is, -1) & ") "}
                            Case "notnull"
                                arrNewWhere = {" (NOT " & GetSQLPart(strFieldid, DBNull.Value, False, Clause_Is, -1) & ") "}
                            Case "empty"
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, DBNull.Value, False, Clause_Is, -1) & " OR " & GetSQLPart(strFieldid, "", False, Clause_Equals, -1) & ") "}
                            Case "notempty"
                                arrNewWhere = {" (NOT " & GetSQLPart(strFieldid, DBNull.Value, False, Clause_Is, -1) & " AND " & GetSQLPart(strFieldid, "", False, Clause_NotEqual, -1) & ") "}
                            Case "zero", "0"
                                arrNewWhere = {" (" & GetSQLPart(strFieldid, DBNull.Value, False, Clause_Is, -1) & " OR " & GetSQLPart(strFieldid, 0, False, Clause_Equals, -1) & ") "}
                            Case Else
                                ' The "@…linked" mode takes the five characters after "@",
                                ' uppercased, as an ID. It then parses
                                ' "field,@ID|field,{DOM,…,@ID}" recursively and wraps the
                                ' resulting SQL as one complex condition. This assumes at least
                                ' five characters follow the "@".
                                If strMode.StartsWithCI("@") AndAlso strMode.EndsWith("linked", StringComparison.CurrentCultureIgnoreCase) Then
                                    Dim strID As String = strMode.Substring(1, 5).ToUpper
                                    Dim strWhere2 As String = ParseSimpleWhereClause(DataBlock, $"{strFieldid},@{strID}|{strFieldid},{{DOM,B0895,DALL,B06B0,@{strID}}}")
                                    arrNewWhere = {New clSQLQueryNew.clConditionComplex(strWhere2)}
                                Else
                                    ' Two-character prefixes are tested before the one-character
                                    ' block below, so ">=5" becomes EqualorGreater with "5" and
                                    ' never reaches the ">" case. Mid(strMode, 3, …) is the text
                                    ' after the prefix.
                                    Select Case mdToolsPrivate.Left(strMode, 2)
                                        Case "!@"
                                            arrNewWhere = {" (" & GetSQLPart(strFieldid, DataBlock.GetFieldData(Mid(strMode, 3, Integer.MaxValue)), False, Clause_NotEqual, -1) & ") "}
                                        Case "!^"
                                            arrNewWhere = {" (" & GetSQLPart(strFieldid, DataBlock.FieldMap.Item(Mid(strMode, 3, Integer.MaxValue)), False, Clause_NotEqual, -1) & ") "}
                                        Case "<>", "!="
                                            arrNewWhere = {" (" & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 3, Integer.MaxValue), Clause_NotEqual) & ") "}
                                        Case ">=", "!<"
                                            arrNewWhere = {" (" & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 3, Integer.MaxValue), Clause_EqualorGreater) & ") "}
                                        Case "<=", "!>"
                                            arrNewWhere = {" (" & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 3, Integer.MaxValue), Clause_EqualorLess) & ") "}
                                        Case "!~"
                                            arrNewWhere = {" (NOT " & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 3, Integer.MaxValue), Clause_Like) & ") "}
                                    End Select
                                End If
                                ' Only reached when no keyword or two-character prefix produced a
                                ' condition.
                                If arrNewWhere Is Nothing Then
                                    Select Case mdToolsPrivate.Left(strMode, 1)
                                        Case "@"
                                            ' "@X" first looks for a field X already collected in
                                            ' arrObjects during this parse. An empty FieldID on
                                            ' the element returned sends the lookup to
                                            ' DataBlock.GetFieldData instead.
                                            Dim oRow = arrObjects.FirstOrDefault(Function(r) r.FieldID = strMode.Substring(1))
                                            If String.IsNullOrEmpty(oRow.FieldID) Then
                                                arrNewWhere = {strFieldid, DataBlock.GetFieldData(Mid(strMode, 2, Integer.MaxValue))}
                                            Else
                                                arrNewWhere = {strFieldid, oRow.Value}
                                            End If
                                        Case "^"
                                            ' "^X" compares with the FieldMap entry for X itself,
                                            ' not with any row value.
                                            arrNewWhere = {strFieldid, DataBlock.FieldMap.Item(Mid(strMode, 2, Integer.MaxValue))}
                                        Case ">"
                                            arrNewWhere = {" (" & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 2, Integer.MaxValue), Clause_GreaterThan) & ") "}
                                        Case "<"
                                            arrNewWhere = {" (" & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 2, Integer.MaxValue), Clause_LessThan) & ") "}
                                        Case "~"
                                            arrNewWhere = {" (" & GetParseWhereClauseSQLPart(strFieldid, Mid(strMode, 2, Integer.MaxValue), Clause_Like) & ") "}
                                    End Select
                                End If
                        End Select
                    Case 3
                        ' Three parts in bracket form give a range. For example, "AB01,[1,5]"
                        ' yields the parts "AB01", "[1" and "5]", the bracket characters are
                        ' stripped, and BETWEEN is used with {"1","5"}. The form "![1,5]" negates
                        ' it.
                        If Left(strMode, 1) = "[" AndAlso Right(vCompare2(2), 1) = "]" Then
                            arrNewWhere = {" (" & GetSQLPart(strFieldid, {Mid(strMode, 2, Integer.MaxValue), Left(vCompare2(2), vCompare2(2).Length - 1)}, False, Clause_Between, -1) & ") "}
                        ElseIf Left(strMode, 2) = "![" AndAlso Right(vCompare2(2), 1) = "]" Then
                            arrNewWhere = {" (NOT " & GetSQLPart(strFieldid, {Mid(strMode, 3, Integer.MaxValue), Left(vCompare2(2), vCompare2(2).Length - 1)}, False, Clause_Between, -1) & ") "}
                        End If
                    Case Else
                        If mdToolsPrivate.Left(strMode, 4) = "{DOM" AndAlso Right(vCompare2.Last, 1) = "}" Then
                            ' A mode starting "{DOM" whose last part ends with "}" is rejoined
                            ' from part 1 onward, including the commas, and parsed as a DOM
                            ' statement. The result is used as an explicit IN subquery, which
                            ' gives the three-element shape.
                            arrNewWhere = {strFieldid, New clSQLQueryNew.clConditionComplex(ParseDomStatement(DataBlock, String.Join(",", vCompare2, 1, vCompare2.GetUpperBound(0)), False)), enClause_Operator.Clause_IN}
                        End If
                End Select

                ' Bit tests apply only when nothing matched so far and the field exists in the
                ' DataBlock's FieldMap as an integer field.
                If arrNewWhere Is Nothing AndAlso (mdToolsPrivate.Left(strMode, 3).EqualsCI("bit") AndAlso DataBlock.FieldMap.ContainsKey(strFieldid) AndAlso DataBlock.FieldMap.Item(strFieldid).FieldType = enFieldType.enInt) Then
                    'BITxx-Felder
                    Dim strWhere2 As String = ""
                    ' With the plain mode "bit", the parts from index 2 are bit numbers ORed into
                    ' one mask. For example, "AB01,bit,0,3" gives 1 Or 8 = 9, which is tested as a
                    ' single BitSet condition.
                    If strMode.Length = 3 Then
                        'Einfache Bit-Abfrage  
                        Dim i2 As Integer = 0
                        For n As Integer = 2 To vCompare2.Length - 1
                            i2 = i2 Or (1 << MakeInt(vCompare2(n)))
                        Next
                        strWhere2 &= GetSQLPart(strFieldid, i2.ToString, False, Clause_BitSet, -1)
                    Else
                        'Mehrfache OR-verknüpfte Bit-Abfragen
                        For n As Integer = 1 To vCompare2.Length - 1
                            If Not String.IsNullOrEmpty(strWhere2) Then strWhere2 &= " OR "
                            ' In the other form, each part from index 1 (the mode included) drops
                            ' its first three characters. For example, "AB01,bit3,bit5" becomes
                            ' BitSet "3" OR BitSet "5".
                            strWhere2 &= GetSQLPart(strFieldid, Mid(vCompare2(n), 4, Integer.MaxValue), False, Clause_BitSet, -1)
                        Next
                    End If
                    arrNewWhere = {" (" & strWhere2 & ") "}
                ElseIf arrNewWhere Is Nothing AndAlso (vCompare2.Length > 2 OrElse Left(strMode, 1) = "!") Then  ' Feldinhalt nicht mit einem der Werte gleich mit dem ersten Element des Vergleichsarrays
                    ' The array holds vCompare2.Length − 1 elements, which are parts 1 to the end.
                    ReDim arrNewWhere(vCompare2.Length - 2)
                    Array.Copy(vCompare2, 1, arrNewWhere, 0, arrNewWhere.Length)
                    If Left(strMode, 1) = "!" Then arrNewWhere(0) = Mid(strMode, 2, Integer.MaxValue)
                    For n As Integer = 0 To arrNewWhere.Length - 1
                        ' Each list value written as "@X" or "^X" is replaced by the DataBlock
                        ' value or the FieldMap entry, the same way as in the single-value modes.
                        If MakeText(arrNewWhere(n)).StartsWith("@"c) Then arrNewWhere(n) = DataBlock.GetFieldData(Mid(MakeText(arrNewWhere(n)), 2, Integer.MaxValue))
                        If MakeText(arrNewWhere(n)).StartsWith("^"c) Then arrNewWhere(n) = DataBlock.FieldMap.Item(Mid(MakeText(arrNewWhere(n)), 2, Integer.MaxValue))
                    Next
                    arrNewWhere = {" (" & IIf(Left(strMode, 1) = "!", "NOT ", Nothing) & GetSQLPart(strFieldid, arrNewWhere, False, Clause_IN, -1) & ") "}
                ElseIf arrNewWhere Is Nothing Then
                    'eine Bedingung
                    arrNewWhere = {strFieldid, strMode}
                End If
            End If
            ' Conditions that produced no array, such as a bare field the FieldMap does not know,
            ' are dropped without a trace.
            If arrNewWhere IsNot Nothing Then colReturnWhere.Add(arrNewWhere)
        Next

        ' Input-Werte ermitteln und return-value
        For n As Integer = 1 To colReturnWhere.Count
            Dim arrActSchwer() = CType(colReturnWhere(n), Object())
            ' Three or more elements mean an explicit operator in element 2, and exactly two mean
            ' equality.
            If UBound(arrActSchwer) > 1 Then
                strReturn = strReturn & GetSQLPart(MakeText(arrActSchwer(0)), arrActSchwer(1), False, MakeInt(arrActSchwer(2)), -1)
            ElseIf UBound(arrActSchwer) > 0 Then
                strReturn = strReturn & GetSQLPart(MakeText(arrActSchwer(0)), arrActSchwer(1), False, Clause_Equals, -1)
            ElseIf TypeOf arrActSchwer(0) Is clSQLQueryNew.clConditionComplex Then
                Dim cc = CType(arrActSchwer(0), clSQLQueryNew.clConditionComplex)
                strReturn = strReturn & cc.GetSQL()
            Else
                ' A single plain element is SQL text that was already built above and is appended
                ' as it is.
                strReturn = strReturn & MakeText(arrActSchwer(0))
            End If
            If n < colReturnWhere.Count Then
                strReturn = strReturn & vWhereLogic(n - 1)
            End If
        Next
        Return strReturn
    End Function


    ''' <summary>
    ''' Collects, in order of first appearance, the distinct two-character prefixes of vFields that
    ''' TableMap knows. One table gives that table's SQL name, looked up through the first field.
    ''' Two tables give a join that treats the second table found as master. Any other count gives
    ''' Nothing. colReturnTables is always replaced, so whatever list the caller passed in is
    ''' discarded.
    ''' </summary>
    Private Function ParseFromClause(vFields() As String, Optional ByRef colReturnTables As List(Of String) = Nothing) As String
        colReturnTables = New List(Of String)
        'collect the objects for the possible tables
        For n As Integer = LBound(vFields) To UBound(vFields)
            Dim NewTab As String = Left(vFields(n), 2)
            If Not colReturnTables.Contains(NewTab) AndAlso TableMap.ContainsKey(NewTab) Then
                colReturnTables.Add(NewTab)
            End If
        Next

        'see, what it gets
        If colReturnTables.Count = 1 Then
            Return FieldMap(vFields(0).ToString).Table.SQLTableName
        ElseIf colReturnTables.Count = 2 Then
            Return GetJoinClause(colReturnTables(1), colReturnTables(0))
        Else
            Return Nothing
        End If
    End Function

    Private Function GetJoinClause(MasterTableID As String, SlaveTableID As String) As String
        'writes "Child INNER JOIN Parent ON Parent.PK = Child.FK AND ShardRelation.PKID = Child.ShardRelation"
        'Keep in mind, that the ChildTable sometimes is called "Master Record" or "Parent Table" (VB)!

        Dim oSlaveTable As TableMap.Entry = TableMap.Item(SlaveTableID)
        ' The first JoinMap entry of the slave table that is marked UseForUI and points to the
        ' master table wins, so the order of entries matters when several match.
        For Each oJoinmap In oSlaveTable.JoinMap
            If oJoinmap.UseForUI AndAlso oJoinmap.Table2 = MasterTableID Then
                Dim oParentField As FieldMap.Entry = FieldMap.Item(oJoinmap.Field1)
                Dim oChildField As FieldMap.Entry = FieldMap.Item(oJoinmap.Field2)
                Dim oParentRelation As FieldMap.Entry = FieldMap.Item(oJoinmap.Owner1)
                Dim oChildRelation As FieldMap.Entry = FieldMap.Item(oJoinmap.Owner2)
                Return oChildField.RealFieldName & " INNER JOIN " & oParentField.RealFieldName & " ON " & oChildField.RealFieldName & " = " & oParentField.RealFieldName & " AND " & oChildRelation.RealFieldName & " = " & oParentRelation.RealFieldName
            End If
        Next
        ' An empty string, not Nothing, tells callers that no join was found.
        Return ""  'Keine Joinbedingung gefunden.
    End Function
#End Region

#Region "Counters"
    ''' <summary>
    ''' Returns the next counter value for a given field or table
    ''' </summary>
    ''' <param name="DataBlock">Datablock to request the value and determine the scope</param>
    ''' <param name="oField">Counterfield</param>
    ''' <returns>Next counter value (string)</returns>
    Public Function CounterValue(DataBlock As clDataBlock, oField As FieldMap.Entry) As String
        ' Uses the counter of the table that owns the field.
        Return CounterValue(DataBlock, oField.Table.TableID)
    End Function

    ''' <summary>
    ''' Returns the next counter value for a given table
    ''' </summary>
    ''' <param name="DataBlock">Datablock to request the value and determine the scope</param>
    ''' <param name="strTableID">Table ID</param>
    ''' <returns>Next counter value (string)</returns>
    Public Function CounterValue(DataBlock As clDataBlock, strTableID As String) As String
        ' Only the first two characters of the ID are used, so longer IDs that start with the same
        ' table prefix share one counter.
        Return clCounter.GetInstance.CounterValue(DataBlock, strTableID.Left(2))
    End Function
#End Region

#Region "Update tables"
    Public Sub ResetChangedFlag(strTableID As String)
        ' The rights check runs before any SQL is built, so the update is only reached once the
        ' check returns.
        RequiresDatabaseChangeRight(strTableID, "Daten in Tabelle {0} zu aktualisieren")

        Dim oTable = TableMap.Item(strTableID)
        ' The UPDATE has no WHERE, so ChangedField is set to False on every row of the table.
        Dim s As String = "update " & oTable.SQLTableName & " SET " & GetSQLPart(oTable.ChangedField, False, False, Clause_Equals, -1)
        ExecLayer.Execute(s, True, -1, True)
        Trace("ResetChangedFlag", s, "")
    End Sub

#End Region

#Region "get object list from query"


    ''' <summary>
    ''' This is the only overload that lets the caller choose the CommandBehavior. The others fall
    ''' back to SequentialAccess.
    ''' </summary>
    Public Function GetDataReaderFromQuery(oQuery As Object, enComandBehavior As CommandBehavior, Optional bThrowExceptions As Boolean = True) As DbDataReader
        Return GetDataReaderFromQuery(ExecLayer, oQuery, True, Nothing, Nothing, bThrowExceptions, True, -1, enComandBehavior)
    End Function

    ''' <summary>
    ''' Like the other instance overloads, this one forwards to the shared version using this
    ''' instance's ExecLayer.
    ''' </summary>
    Public Function GetDataReaderFromQuery(oQuery As Object, Optional bDisconnectRecordset As Boolean = True, Optional oChangeHandler As Microsoft.Data.SqlClient.OnChangeEventHandler = Nothing, Optional bThrowExceptions As Boolean = True, Optional bTrace As Boolean = True, Optional nCommandTimeoutSecs As Integer = -1) As DbDataReader
        Return GetDataReaderFromQuery(ExecLayer, oQuery, bDisconnectRecordset, oChangeHandler, Nothing, bThrowExceptions, bTrace, nCommandTimeoutSecs)
    End Function

    Public Function GetDataReaderFromQuery(oQuery As Object, arrParameters() As DbParameter, Optional bThrowExceptions As Boolean = True, Optional bTrace As Boolean = True, Optional nCommandTimeoutSecs As Integer = -1) As DbDataReader
        Return GetDataReaderFromQuery(ExecLayer, oQuery, False, Nothing, arrParameters, bThrowExceptions, bTrace, nCommandTimeoutSecs)
    End Function

    ''' <summary>
    ''' Runs the query (with its parameters, if any) and adds one object per row, made by oRowFactoryFunction from the reader, to a new list T.
    ''' </summary>
    Public Function Query(Of T As {IList, New})(oQuery As Object, oRowFactoryFunction As Func(Of IDataReader, Object), Optional arrParameters() As DbParameter = Nothing) As T
        Dim colResult As New T
        ' The reader runs with SequentialAccess by default, so the row factory must read columns
        ' in ascending order. Using closes the reader even if the factory throws.
        Using oReader As DbDataReader = GetDataReaderFromQuery(ExecLayer, oQuery, True, Nothing, arrParameters, True, True, -1)
            While oReader.Read()
                colResult.Add(oRowFactoryFunction(oReader))
            End While
        End Using
        Return colResult
    End Function

    ''' <summary>
    ''' oQuery may be a clSQLQuery (its SQL property is used), a clSQLQueryNew (its GetSQL result is
    ''' used) or anything else, which is converted to a string.
    ''' </summary>
    Friend Shared Function GetDataReaderFromQuery(oExecLayer As clExecLayer, oQuery As Object, bDisconnectRecordset As Boolean, oChangeHandler As Microsoft.Data.SqlClient.OnChangeEventHandler, arrParameters() As DbParameter, bThrowExceptions As Boolean, bTrace As Boolean, nCommandTimeoutSecs As Integer, Optional enComandBehavior As CommandBehavior = CommandBehavior.SequentialAccess) As DbDataReader
        Dim strQuery As String
        If TypeOf oQuery Is clSQLQuery Then
            strQuery = CType(oQuery, clSQLQuery).SQL
        ElseIf TypeOf oQuery Is clSQLQueryNew Then
            strQuery = CType(oQuery, clSQLQueryNew).GetSQL
        Else
            strQuery = oQuery
        End If
        Return oExecLayer.ExecuteDataReader(strQuery, arrParameters, oChangeHandler, bThrowExceptions, bTrace, nCommandTimeoutSecs, enComandBehavior)
    End Function


    Public Function GetDataTableFromQuery(oQuery As Object, Optional bDisconnectRecordset As Boolean = True, Optional Params() As DbParameter = Nothing, Optional nCommandTimeOut As Integer = -1) As DataTable
        Dim strQuery As String
        ' Resolves the query object the same way as GetDataReaderFromQuery, but returns the result
        ' as a DataTable.
        If TypeOf oQuery Is clSQLQuery Then
            strQuery = CType(oQuery, clSQLQuery).SQL
        ElseIf TypeOf oQuery Is clSQLQueryNew Then
            strQuery = CType(oQuery, clSQLQueryNew).GetSQL
        Else
            strQuery = oQuery
        End If
        Return ExecLayer.ExecuteDataTable(strQuery, Params, Nothing, True, nCommandTimeOut)
    End Function


    Public Function GetCollectionFromQuery(oQuery As clSQLQuery) As Dictionary(Of String, Object())
        ' Takes the SQL text from the query object and delegates to the string-based overload.
        Return GetCollectionFromQuery(oQuery.SQL)
    End Function
#End Region

End Class
