' Builds list queries for the data engine and turns their results into row objects. GetList checks
' five-character field IDs against FieldMap and assembles a clSQLQuery in a fixed order: two key
' columns, the requested fields, optional child fields, then joins, search, where and sort
' clauses. It then looks up the SQL text in moCache before running it, and groups the reader's
' records into owner rows with optional child sub-rows. The shared GetObjects functions run caller
' SQL and build typed clRowObjectsBase instances through a factory, which defaults to Activator on
' the table named by the type's TableID attribute. The GetListNew overloads forward a
' clSQLQueryNew to a fuller GetListNew overload. Option Compare Text makes the Like patterns and
' string comparisons here case-insensitive.
Option Compare Text

Imports System.Data.Common
Imports mimevel.common

Imports garveLin.mdFieldmap

Partial Public Class clDataEngine
    Implements IDisposable

    ''' <summary>
    ''' Returns Nothing when vGetFields1 is empty or any field ID is unknown; otherwise it returns
    ''' either a cached clGetListData for identical SQL or a new one. The query's columns are laid
    ''' out as follows: column 0 is the root table's 999 field, column 1 its 000 field, then the
    ''' requested fields, then the child table's 999 and 000 fields and its own fields.
    ''' lReturnCacheTimeStamp is written back by reference from the cache.
    ''' </summary>
    Public Function GetList(ByVal DataBlock As clDataBlock, ByVal vGetFields1() As String, Optional ByVal vGetFields2() As String = Nothing, Optional ByVal strSearch As String = "", Optional ByVal lLines As Integer = 100000, Optional ByVal SearchWild As Boolean = True, Optional ByVal bchildlines As Boolean = False, Optional ByVal clWhere As Collection = Nothing, Optional ByVal clSort As Collection = Nothing, Optional ByVal clSpecialJoin() As Object = Nothing, Optional ByRef lReturnCacheTimeStamp As Integer = 0) As clGetListData

        Dim strFieldID, strTableID As String
        Dim i As Integer
        Dim strSQLQueryString As String
        Dim dr As System.Data.Common.DbDataReader
        Dim j As Integer
        Dim lStart, Z As Integer
        Dim used_IDs As Collection
        Dim strResult As String
        Dim lChildKeyColumn, lChildOwnerColumn, lChildLastColumn As Integer
        Dim s As String
        Dim g As Integer
        Dim op As enClause_Operator
        Dim oSQLSub, oSQLQuery As clSQLQuery
        Dim strFieldFormat, strTableID2 As String
        Dim rdOwner, rdChild As New clRowData
        Dim rowOwner, rowChild As clRowData
        Dim strField As String
        Dim lenFields As Integer
        Dim tmpEntry As mdFieldmap.TableMap.Entry = Nothing
        Dim tmpEntryKey, tmpEntryOwner As String
        Dim tmpEntryOwner1, tmpEntryKey1 As Integer
        Dim tmpEntryKey2, tmpEntryKey3 As String
        Dim tmpEntryChild As mdFieldmap.TableMap.Entry = Nothing
        Dim strError As String
        Dim tmpGetListData, tmpReturnData As clGetListData

#Region "CheckFields"

        ' Only a message is shown here; execution continues, and any fields given in vGetFields2
        ' are still validated and added to the query below.
        If vGetFields2 IsNot Nothing Then
            ' Defunkt vGetFields2 wird nicht mehr unterstüzt
            MsgBox(_T("Fehler: vGetFields2 wird nicht unterstützt!", Nothing))
        End If

        used_IDs = New Collection
        tmpEntryOwner = ""

        ' Arrays rejected by IsBad become empty arrays, so the UBound and LBound calls that follow
        ' always have an array to work on.
        If IsBad(vGetFields1) Then
            vGetFields1 = Array.Empty(Of String)
        End If
        If IsBad(vGetFields2) Then
            vGetFields2 = Array.Empty(Of String)
        End If

        ' Prüfen ob FieldID in FieldMap

#End Region

        ' With no requested fields nothing below runs, and the function result keeps its default
        ' value, Nothing.
        If UBound(vGetFields1) <> -1 Then

            strError = ""
            ' Feldnamen prüfen
            For i = LBound(vGetFields1) To UBound(vGetFields1)
                ' Only the first five characters are checked. A context pattern such as
                ' 10005(20001|30004) is therefore validated by its outer ID alone, and its inner
                ' IDs are not checked here.
                If Not FieldMap.ContainsKey(Left(vGetFields1(i), 5)) Then

                    strError = strError & ", " & vGetFields1(i)

                End If
            Next i
            ' nur wenn alle FeldIDs gültig sind wird die abfrage ausgeführt
            For i = LBound(vGetFields2) To UBound(vGetFields2)
                If Not FieldMap.ContainsKey(Left(vGetFields2(i), 5)) Then

                    strError = strError & ", " & vGetFields2(i)

                End If
            Next

            ' All unknown IDs are gathered into one comma-prefixed list and shown once, and the
            ' call returns Nothing, so callers must handle a Nothing result.
            If strError <> "" Then
                MsgBox(_TF("Fehler: clDataEngine:GetList  FieldIDs not found: {0}", strError))
                GetList = Nothing
            Else

                oSQLQuery = New clSQLQuery(Me)

                ' Namen ermitteln und root Tabelle zu Table objekt  aufloesen
                strTableID = Trim(Left(vGetFields1(0), 2))
                strFieldID = strTableID & "000"
                s = FieldMap.Item(strFieldID).RealFieldName & "." & TableMap(strTableID).SQLTableName

                ' specarray holds one format string per reader column, indexed by column position;
                ' slots 0 and 1, which belong to the key columns, stay unset.
                Dim specarray() As String = Array.Empty(Of String)
                Dim lStartTime As Double = Now.ToOADate()

                ' SELECT Felder aufzaehlen und in .fields speichern
                oSQLQuery.MaxRecords = lLines

                'Select
                'Keys fuer rows ermitteln
                oSQLQuery.AddField(strTableID & "999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
                oSQLQuery.AddField(strTableID & "000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")

                ' lStart is the reader column of the first requested field. Example: three fields
                ' at indices 0 to 2 give Z = 2 - 0 + 2 = 4, so the fields occupy columns 2, 3 and
                ' 4.
                lStart = 2

                Z = UBound(vGetFields1) - LBound(vGetFields1) + lStart
                g = lStart
                ReDim Preserve specarray(Z)

                For i = LBound(vGetFields1) To UBound(vGetFields1)
                    strField = vGetFields1(i)

                    ' The table entry of the first field becomes the table of every owner row
                    ' identifier created in the read loop.
                    If i = LBound(vGetFields1) Then
                        tmpEntry = FieldMap.Item(strField).Table
                    End If

                    ' In Like, # matches one digit while the parentheses and bar match themselves,
                    ' so this recognises a context field written as outer(middle|target). Example:
                    ' for 10005(20001|30004), Left gives 10005, Mid at 7 gives 20001 and Mid at 13
                    ' gives 30004.
                    If strField Like "#####(#####|#####)" Then
                        strFieldFormat = Mid(strField, 7, 5) 'context field is referenced by 6th column, that contains the context pk
                        strTableID2 = Left(strField, 5) 'context field is from this table
                        strField = Mid(strField, 13, 5) 'thsi is the field we want

                        '-----------------------------------------------------------
                        'Contextfield will be queried using a simple subquery
                        oSQLSub = New clSQLQuery(Me)
                        oSQLSub.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP 'output of 1 value is expected
                        oSQLSub.AddField(strField, "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMFirst, clSQLQuery.enExpressionType.NormalField, "")
                        ' The subquery is tied to the outer row by comparing the middle ID with
                        ' the outer ID, which is passed as the value. Its single result is taken
                        ' with the DOMFirst group function.
                        oSQLSub.AddSimpleWhereClause(strFieldFormat, CType(strTableID2, String), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                        ' The finished subquery SQL is placed in parentheses and added as a
                        ' prepared expression, so it still takes exactly one column position in
                        ' the result.
                        oSQLQuery.AddField("(" & oSQLSub.SQL & ")", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.PreparedData, "")

                    Else
                        oSQLQuery.AddField(strField, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
                    End If


                    ' For a context field, the owner row's field list receives the target field,
                    ' while the format below is read from the outer ID.
                    rdOwner.Fields.Add(FieldMap.Item(strField))

                    strResult = FieldMap.Item(Left(vGetFields1(i), 5)).FieldFormat

                    ' A missing format leaves an empty slot, which later makes the read loop
                    ' decode the raw value with mdDeEncode.Decode instead of calling Format.
                    If IsBad(strResult) Then
                        strResult = ""
                    End If

                    specarray(g) = strResult
                    g += 1
                Next

                ' Child fields are appended after the owner fields, preceded by the child table's
                ' 999 and 000 columns; the child key and owner column positions are derived from
                ' Z.
                If UBound(vGetFields2) >= 0 Then
                    oSQLQuery.AddField(Trim(Left(vGetFields2(0), 2)) & "999", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
                    oSQLQuery.AddField(Trim(Left(vGetFields2(0), 2)) & "000", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
                    oSQLQuery.AddFields(vGetFields2)

                    ' Example: with Z = 4, the child key is read from column 5 and the child owner
                    ' from column 6.
                    lChildKeyColumn = Z + 1      'child key column follows the last owner field column
                    lChildOwnerColumn = Z + 2    'child owner column follows the child key column

                    lChildLastColumn = UBound(vGetFields2) - LBound(vGetFields2) + lChildOwnerColumn
                    g = lChildOwnerColumn
                    ReDim Preserve specarray(lChildLastColumn)

                    For i = LBound(vGetFields2) To UBound(vGetFields2)
                        strField = Left(vGetFields2(i), 5)
                        strResult = FieldMap.Item(strField).FieldFormat

                        If i = LBound(vGetFields2) Then
                            tmpEntryChild = FieldMap.Item(strField).Table
                        End If

                        rdChild.Fields.Add(FieldMap.Item(strField))

                        If IsBad(strResult) Then
                            strResult = ""
                        End If

                        specarray(g) = strResult
                        g += 1
                    Next
                Else
                    ' Without child fields, lChildKeyColumn keeps its initial value of 0, and that
                    ' is what makes the read loop skip child-row creation.
                    lChildOwnerColumn = 0
                    lChildLastColumn = -1
                End If

                'kreuztabellen gleich anjoinen

                If oSQLQuery.TableCount > 1 Then

                    i = 2

                    ' When the fields span more than one table, the join map between table 0 and
                    ' table 1 is consulted in both directions, and a left join is added for each
                    ' entry flagged UseForUI. A special join pair replaces this with a single
                    ' inner join.
                    If IsBad(clSpecialJoin) Then
                        For Each oJoin As mdFieldmap.JoinMapEntry In GetJoinData(oSQLQuery.Tables(0), False, oSQLQuery.Tables(1))
                            If oJoin.UseForUI Then
                                oSQLQuery.SetupJoin(oJoin.Reverse(), JOIN_TYPE.LEFT_JOIN) 'append als left join!
                            End If
                        Next

                        For Each oJoin As mdFieldmap.JoinMapEntry In GetJoinData(oSQLQuery.Tables(1), False, oSQLQuery.Tables(0))
                            If oJoin.UseForUI Then
                                oSQLQuery.SetupJoin(oJoin, JOIN_TYPE.LEFT_JOIN) 'append als left join!
                            End If
                        Next
                    Else
                        ' clSpecialJoin(0) and clSpecialJoin(1) are field IDs; their first two
                        ' characters name the two tables, which are joined on equality of those
                        ' fields.
                        oSQLQuery.SetupJoin(Left(MakeText(clSpecialJoin(0)), 2), MakeText(clSpecialJoin(0)), Left(MakeText(clSpecialJoin(1)), 2), MakeText(clSpecialJoin(1)), enClause_Operator.Clause_Equals, JOIN_TYPE.INNER_JOIN)
                    End If
                ElseIf bchildlines Then 'alternativ childkey childowner joinen

                    ' With a single table and bchildlines set, the join map entries for table 0
                    ' become equality filters whose values are read from the current DataBlock.
                    ' This limits the list to rows that match that record's key and owner.
                    For Each oJoin As mdFieldmap.JoinMapEntry In GetJoinData(oSQLQuery.Tables(0), True, "")
                        If oJoin.UseForUI Then
                            oSQLQuery.AddSimpleWhereClause(oJoin.Field1, DataBlock.GetFieldData(oJoin.Field2), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                            oSQLQuery.AddSimpleWhereClause(oJoin.Owner1, DataBlock.GetFieldData(oJoin.Owner2), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                        End If
                    Next
                End If

                ' Suchbegriff auswerten
                If strSearch <> "" Then

                    ' Each searchable field adds a clause combined with LOGIC_SUB_OR, so a row
                    ' matches when any one field matches. Date, timestamp and BLOB fields are
                    ' never searched.
                    For i = LBound(vGetFields1) To UBound(vGetFields1)
                        ' In wild mode the type check uses the context pattern's target field, so
                        ' a string target can be searched through its subquery.
                        If vGetFields1(i) Like "#####(#####|#####)" AndAlso SearchWild <> False Then
                            strField = Mid(vGetFields1(i), 13, 5)
                        Else
                            strField = Left(vGetFields1(i), 5)
                        End If
                        If FieldMap.FieldType(strField) <> enFieldType.enDate AndAlso FieldMap.FieldType(strField) <> enFieldType.enTimeStamp AndAlso FieldMap.FieldType(strField) <> enFieldType.enBLOB Then

                            ' Wild search adds a prefix LIKE only for string and memo fields, and
                            ' other types then get no clause at all. Example: strSearch abc
                            ' becomes LIKE abc%, which matches abcd. Without wild mode, every
                            ' allowed field is compared for equality with strSearch.
                            If SearchWild Then
                                Select Case FieldMap.FieldType(strField)
                                    Case enFieldType.enString, enFieldType.enMemo

                                        If vGetFields1(i) Like "#####(#####|#####)" Then
                                            strField = vGetFields1(i)
                                            strFieldFormat = Mid(strField, 7, 5) 'context field is referenced by 6th column, that contains the context pk
                                            strTableID2 = Left(strField, 5) 'context field is from this table
                                            strField = Mid(strField, 13, 5) 'thsi is the field we want

                                            '-----------------------------------------------------------
                                            'Contextfield will be queried using a simple subquery
                                            oSQLSub = New clSQLQuery(Me)
                                            oSQLSub.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP 'output of 1 value is expected
                                            oSQLSub.AddField(strField, "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMFirst, clSQLQuery.enExpressionType.NormalField, "")
                                            oSQLSub.AddSimpleWhereClause(strFieldFormat, CType(strTableID2, String), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                                            ' The search is run against the same correlated
                                            ' subquery expression used for the selected column,
                                            ' not against a real table column.
                                            oSQLQuery.AddComplexWhereClause("(" & oSQLSub.SQL & ")", strSearch & "%", strField, enClause_Operator.Clause_Like, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)


                                        Else
                                            oSQLQuery.AddSimpleWhereClause(strField, strSearch & "%", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Like, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                                        End If

                                End Select
                            Else
                                oSQLQuery.AddSimpleWhereClause(strField, strSearch, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                            End If

                        End If

                        rdOwner.Fields.Add(FieldMap.Item(strField))
                    Next

                    If UBound(vGetFields2) > 0 Then
                        For i = LBound(vGetFields2) To UBound(vGetFields2)


                            If vGetFields2(i) Like "#####(#####|#####)" AndAlso SearchWild <> False Then
                                strField = Mid(vGetFields2(i), 13, 5)
                            Else
                                strField = Left(vGetFields2(i), 5)
                            End If

                            If FieldMap.FieldType(strField) <> enFieldType.enDate AndAlso FieldMap.FieldType(strField) <> enFieldType.enTimeStamp AndAlso FieldMap.FieldType(strField) <> enFieldType.enBLOB Then
                                If SearchWild Then
                                    Select Case FieldMap.FieldType(strField)
                                        Case enFieldType.enString, enFieldType.enMemo


                                            If vGetFields2(i) Like "#####(#####|#####)" Then
                                                strField = vGetFields2(i)
                                                strFieldFormat = Mid(strField, 7, 5) 'context field is referenced by 6th column, that contains the context pk
                                                strTableID2 = Left(strField, 5) 'context field is from this table
                                                strField = Mid(strField, 13, 5) 'thsi is the field we want

                                                '-----------------------------------------------------------
                                                'Contextfield will be queried using a simple subquery
                                                oSQLSub = New clSQLQuery(Me)
                                                oSQLSub.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECTGROUP 'output of 1 value is expected
                                                oSQLSub.AddField(strField, "", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMFirst, clSQLQuery.enExpressionType.NormalField, "")
                                                oSQLSub.AddSimpleWhereClause(strFieldFormat, CType(strTableID2, String), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_AND, True)
                                                oSQLQuery.AddComplexWhereClause("(" & oSQLSub.SQL & ")", strSearch & "%", strField, enClause_Operator.Clause_Like, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR)

                                            Else
                                                oSQLQuery.AddSimpleWhereClause(strField, strSearch & "%", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Like, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                                            End If
                                    End Select
                                Else
                                    oSQLQuery.AddSimpleWhereClause(strField, strSearch, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, enClause_Operator.Clause_Equals, WHERE_CLAUSE_LOGIC.LOGIC_SUB_OR, False)
                                End If
                            End If
                        Next

                    End If

                End If

                'Bedingungsstrings auswerten(array nach id, value, Where - clause)
                If Not IsBad(clWhere) Then
                    ' Each entry is an object array: element 0 is a field ID, element 1 the value,
                    ' and an optional element 2 the operator as an integer. A one-element array is
                    ' passed through as a ready-made clause with no operator, and all entries are
                    ' combined with AND.
                    For Each wherearr As Object() In clWhere
                        If UBound(wherearr) > 1 Then 'operator ist gesetzt
                            op = CType(MakeInt(wherearr(2)), enClause_Operator)
                        Else
                            op = enClause_Operator.Clause_Equals
                        End If

                        If UBound(wherearr) > 0 Then
                            oSQLQuery.AddSimpleWhereClause(MakeText(wherearr(0).ToString()), wherearr(1), "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, op, WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
                        Else
                            oSQLQuery.AddComplexWhereClause(MakeText(wherearr(0)), Nothing, Nothing, enClause_Operator.Clause_NoOperator, WHERE_CLAUSE_LOGIC.LOGIC_AND)
                        End If
                    Next
                End If
                'Sort strings auswerten (nach FieldID suffix desc für descending


                If Not IsBad(clSort) Then
                    For Each strSortKey As String In clSort
                        ' A key ending in desc, in any letter case, is cut to its five-character
                        ' field ID and sorted descending; for example, 12003desc becomes 12003
                        ' descending. Other keys are passed unchanged and sort ascending.
                        If strSortKey Like "*desc" Then
                            strSortKey = Left(strSortKey, 5)
                            oSQLQuery.AddOrderClause(strSortKey, True, "")
                        Else
                            oSQLQuery.AddOrderClause(strSortKey, False, "")
                        End If
                    Next
                Else
                    ' Without explicit sort keys, the list is ordered ascending by the first
                    ' requested field.
                    oSQLQuery.AddOrderClause(vGetFields1(0), False, "")
                End If

                ' SQL String ausführen und Recordset generieren

                '--------------------------------------------------------------------
                'Check Query cache
                strSQLQueryString = oSQLQuery.SQL

                ' The full SQL text is the cache key, so any difference in fields, filters, search
                ' or sort produces a separate entry. The timestamp starts at -1 and is filled in
                ' by the cache lookup.
                lReturnCacheTimeStamp = -1
                tmpGetListData = moCache.GetCacheEntry(strSQLQueryString, lReturnCacheTimeStamp)

                ' On a cache hit the cached clGetListData object is returned directly, and the
                ' database is not queried.
                If tmpGetListData IsNot Nothing Then
                    GetList = tmpGetListData
                Else


                    tmpReturnData = New clGetListData
                    ' SequentialAccess requires each record's columns to be read in increasing
                    ' order, and the loop below keeps that order: columns 0 and 1, then the owner
                    ' fields, then the child columns.
                    dr = ExecLayer.ExecuteDataReader(strSQLQueryString, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)

#Region "LoadValues"
                    'Werte holen
                    ' Daten in array einlesen
                    lenFields = UBound(vGetFields1)

                    rowOwner = New clRowData
                    rowChild = New clRowData
                    tmpEntryOwner1 = -1
                    tmpEntryKey1 = -1

                    Try
                        Do While dr.Read
                            ' Column 0 is the record key and column 1 the owner value. A new owner
                            ' row starts only when the owner value differs from the current row's
                            ' key, so records with equal owners are merged only if they arrive
                            ' next to each other.
                            tmpEntryKey = dr(0).ToString
                            tmpEntryOwner = dr(1).ToString

                            ' Neue row entry

                            If tmpEntryOwner <> rowOwner.Key Then
                                tmpEntryOwner1 += 1
                                rowOwner = New clRowData(New clRowIdentifier(tmpEntryOwner, tmpEntryKey, tmpEntry), rdOwner.Fields)


                                tmpReturnData.Rows.Add(rowOwner)

                                With rowOwner
                                    ' Data(0) holds the owner value, and Data(1) onward hold
                                    ' columns lStart + 1 to Z; column lStart itself is not copied.
                                    ' Example: with Z = 4, columns 3 and 4 go to Data(1) and
                                    ' Data(2).
                                    j = 1
                                    .Data(0) = tmpEntryOwner
                                    For i = lStart + 1 To Z

                                        ' Columns without a format string are converted to text
                                        ' and decoded; the others are formatted with the format
                                        ' string stored in specarray at the same column index.
                                        If String.IsNullOrEmpty(specarray(i)) Then
                                            .Data(j) = mdDeEncode.Decode(MakeText(dr(i)))
                                        Else
                                            .Data(j) = Format(dr(i), specarray(i), Nothing)
                                        End If


                                        j = j + 1
                                    Next
                                    .Status = clRowData.enRowStatus.enReady
                                End With
                                tmpEntryKey1 = -1
                            End If

                            ' clChildren erzeugen

                            If lChildKeyColumn > 0 Then
                                ' Child key and owner are read as text for every record, which
                                ' keeps the sequential column order even when no child row is
                                ' created.
                                tmpEntryKey2 = dr(lChildKeyColumn).ToString
                                tmpEntryKey3 = dr(lChildOwnerColumn).ToString
                                If tmpEntryKey2 = "" Then

                                    tmpEntryKey1 += 1

                                    rowChild = New clRowData(New clRowIdentifier(tmpEntryKey3, tmpEntryKey2, tmpEntryChild), rdChild.Fields)

                                    ' The child row is attached to the owner row currently being
                                    ' filled, and its RawData is sized to the number of child
                                    ' columns after the owner column.
                                    rowOwner.SubRows.Add(rowChild)

                                    With rowChild
                                        ReDim .RawData(lChildLastColumn - lChildOwnerColumn)
                                        j = 1
                                        .Data(0) = tmpEntryKey3
                                        For i = lChildOwnerColumn + 1 To lChildLastColumn
                                            If String.IsNullOrEmpty(specarray(i)) Then
                                                .Data(j) = mdDeEncode.Decode(MakeText(dr(i)))
                                            Else
                                                .Data(j) = Format(dr(i), specarray(i), Nothing)
                                            End If
                                            j = j + 1
                                        Next

                                    End With

                                End If


                            End If

                            'tmpEntryChild und EntryOwner sind immer die key werte der tabelle die im SQL auch als erstes auftaucht
                            'tmpEntryOwner = ID der entry in tmpEntry
                            'tmpEntryChild = ID der entry in tmpEntryChild

                        Loop
                    Finally
                        ' The reader is closed even when reading or formatting throws; in that
                        ' case nothing is cached and the exception propagates to the caller.
                        dr.Close()
                    End Try

                    ' The new result is stored under the SQL text together with the query's
                    ' tables, and the timestamp returned by the cache is handed back to the
                    ' caller.
                    lReturnCacheTimeStamp = moCache.AddCacheEntry(strSQLQueryString, oSQLQuery.Tables, tmpReturnData, False, -1)

                    GetList = tmpReturnData


#End Region

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Runs caller SQL and reads each record's key, optional second key and owner, locating the
    ''' columns by the field names of T's table. It then builds one T per record through the
    ''' factory. All identifiers are buffered first, so the factory runs only after the reader is
    ''' disposed. The default factory needs a T constructor taking a clDataBlock and a
    ''' clRowIdentifier.
    ''' </summary>
    Public Shared Function GetObjectsByKeyAndOwnerQuery(Of T As clRowObjectsBase)(ByVal oDataBlock As clDataBlock, ByVal strSql As String, Optional createInstanceFunction As Func(Of clRowIdentifier, T) = Nothing, Optional ByVal arrParams() As DbParameter = Nothing) As IEnumerable(Of T)
        If createInstanceFunction Is Nothing Then createInstanceFunction = Function(oRowIdentifier As clRowIdentifier) As T
                                                                                Return CType(Activator.CreateInstance(GetType(T), oDataBlock, oRowIdentifier), T)
                                                                            End Function

        ' T must carry a TableID attribute; its Id selects the table entry whose key, key2 and
        ' owner field names are used to find the columns.
        Dim strTableId As String = CType(GetType(T).GetCustomAttributes(GetType(TableID), False)(0), TableID).Id
        Dim oTable As mdFieldmap.TableMap.Entry = oDataBlock.TableMap(strTableId)
        Dim lstReults As New List(Of Tuple(Of String, String, String))

        Using dr As IDataReader = GetDataReaderFromQuery(oDataBlock.ExecLayer, strSql, True, Nothing, arrParams, True, True, -1, CommandBehavior.SequentialAccess)
            If Not dr Is Nothing Then

                Dim iOrdKey As Integer = dr.GetOrdinal(oTable.KeyField.RealFieldName)
                ' -1 marks a table without a second key column, which puts Nothing into the
                ' tuple's middle item.
                Dim iOrdKey2 As Integer = If(oTable.ContainsKey2Column, dr.GetOrdinal(oTable.Key2Field.RealFieldName), -1)
                Dim iOrdOwner As Integer = dr.GetOrdinal(oTable.OwnerField.RealFieldName)

                Dim strKey, strOwner As String


                While dr.Read
                    ' GetString requires these columns to hold string values.
                    strKey = dr.GetString(iOrdKey)
                    strOwner = dr.GetString(iOrdOwner)
                    lstReults.Add(New Tuple(Of String, String, String)(strKey, If(iOrdKey2 > -1, dr.GetString(iOrdKey2), Nothing), strOwner))
                End While
            End If

        End Using

        Dim result As List(Of T) = New List(Of T)
        For Each t1 As Tuple(Of String, String, String) In lstReults
            result.Add(createInstanceFunction(clRowIdentifier.New2(t1.Item1, t1.Item2, t1.Item3, strTableId)))
        Next

        Return result
    End Function



    ''' <summary>
    ''' Resolves the table ID from T's TableID attribute and forwards the call to the overload that
    ''' takes a table ID.
    ''' </summary>
    Public Shared Function GetObjectsFromQuery(Of T As clRowObjectsBase)(ByVal oDataBlock As clDataBlock, ByVal strSql As String, ByVal arrParameters As DbParameter(), ByVal createInstanceFunction As Func(Of clRowData, T)) As IEnumerable(Of T)
        Dim strTableId As String = CType(GetType(T).GetCustomAttributes(GetType(TableID), False)(0), TableID).Id
        Return GetObjectsFromQuery(Of T)(oDataBlock, strTableId, strSql, arrParameters, createInstanceFunction)
    End Function


    ''' <summary>
    ''' Builds the base SELECT from the table entry and appends the condition after WHERE only when
    ''' the condition is not empty. arrParameters is forwarded unchanged along with the SQL.
    ''' </summary>
    Public Shared Function GetObjectsFromQuery(Of T As clRowObjectsBase)(ByVal oDataBlock As clDataBlock, ByVal oTable As mdFieldmap.TableMap.Entry, ByVal strCondition As String, ByVal arrParameters As DbParameter(), ByVal createInstanceFunction As Func(Of clRowData, T)) As IEnumerable(Of T)
        Dim strSql As String = oTable(oDataBlock, False, Nothing)
        If IsNotEmpty(strCondition) Then
            strSql &= " WHERE " & strCondition
        End If
        Return GetObjectsFromQuery(Of T)(oDataBlock, oTable.TableID, strSql, arrParameters, createInstanceFunction)
    End Function

    ''' <summary>
    ''' Unlike GetObjectsByKeyAndOwnerQuery, each T is built while the reader is still open, from a
    ''' clRowData that wraps the current record. The default factory needs a T constructor taking a
    ''' clDataBlock and a clRowData.
    ''' </summary>
    Public Shared Function GetObjectsFromQuery(Of T As clRowObjectsBase)(ByVal oDataBlock As clDataBlock, ByVal strTableId As String, ByVal strSql As String, ByVal arrParameters As DbParameter(), ByVal createInstanceFunction As Func(Of clRowData, T)) As IEnumerable(Of T)
        If createInstanceFunction Is Nothing Then createInstanceFunction = Function(oRowData As clRowData) As T
                                                                               Return CType(Activator.CreateInstance(GetType(T), oDataBlock, oRowData), T)
                                                                           End Function

        Dim oTable As mdFieldmap.TableMap.Entry = oDataBlock.TableMap(strTableId)
        Dim result As New List(Of T)

        Using dr As IDataReader = GetDataReaderFromQuery(oDataBlock.ExecLayer, strSql, True, Nothing, arrParameters, True, True, -1, CommandBehavior.SequentialAccess)
            ' The table's key and owner columns are located by name before any record is read. A
            ' -1 ordinal for either one aborts with a MimevelException before any object is
            ' created.
            Dim iOrdKey As Integer = dr.GetOrdinal(oTable.KeyField.RealFieldName)
            Dim iOrdOwner As Integer = dr.GetOrdinal(oTable.OwnerField.RealFieldName)

            If iOrdKey = -1 OrElse iOrdOwner = -1 Then Throw New mimevel.common.Exceptions.MimevelException("Missing key or owner column")

            While dr.Read
                result.Add(createInstanceFunction(New clRowData(dr)))
            End While
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Forwards the query's table, fields, where and sort clauses to the full GetListNew overload,
    ''' letting the caller choose string decoding and DISTINCT. The timestamp is returned by
    ''' reference.
    ''' </summary>
    Public Function GetListNew(ByVal oSQL As clSQLQueryNew, ByVal lMaxLines As Integer, ByRef lReturnTimeStamp As Integer, ByVal bDecodeStrings As Boolean, bDistinct As Boolean) As clGetListData
        Return GetListNew(oSQL.From.Table, Nothing, oSQL.Fields, Nothing, oSQL.Where, oSQL.Sort, lMaxLines, lReturnTimeStamp, False, bDecodeStrings, bDistinct, enSqlFlags.None, Nothing)
    End Function

    'alternative getlist from relation table
    Public Function GetListNew(ByVal oSQL As clSQLQueryNew, ByVal lMaxLines As Integer, ByRef lReturnTimeStamp As Integer) As clGetListData
        ' Differs from the overload above only in that strings are always decoded and DISTINCT
        ' follows the query's own setting.
        Return GetListNew(oSQL.From.Table, Nothing, oSQL.Fields, Nothing, oSQL.Where, oSQL.Sort, lMaxLines, lReturnTimeStamp, False, True, oSQL.Distinct, enSqlFlags.None, Nothing)
    End Function


End Class
