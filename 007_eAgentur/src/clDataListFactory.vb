''' <summary>
''' Builds and runs the data source behind a selectable list, choosing the list type from whichever
''' of nine tag names the tag handler holds. The constructor picks that type, forms a cache key from
''' the tag values, and for "list" and "lookup" prepares an SQL query object through GetList or
''' GetLookup. That query's text then becomes the key. SetFilterIdentifier and SetFilterSearch add
''' conditions to the prepared query, so they belong after construction and before Query. Query runs
''' that query or generates the rows for the other types, and CheckIfFlag reports whether an enum or
''' lookup list is flag-valued.
''' </summary>
Public Class clDataListFactory
    Public Datablock As clDataBlock
    Public TagHandler As clTagHandler
    Public Identifier As clRowIdentifier
    ''' <summary>
    ''' Cache key: the type's tag value followed by the filter and listfilter values, each after an
    ''' underscore. For list and lookup types the generated SQL text replaces it.
    ''' </summary>
    Public Key As String
    ''' <summary>
    ''' Set only by GetList or GetLookup and stays Nothing for the other types. SetFilterIdentifier
    ''' and SetFilterSearch dereference it.
    ''' </summary>
    Public SQL As clSQLQueryNew = Nothing
    ''' <summary>
    ''' Field appended to the query for the hideold option; GetLookup fixes it to a constant field
    ''' ID.
    ''' </summary>
    Public HiddenFieldID As String = Nothing
    ''' <summary>
    ''' First of the nine list tag names found in the tag handler, or left unset when none is
    ''' present.
    ''' </summary>
    Public Type As String
    Public LocationNameForError As String
    ''' <summary>
    ''' Passed to the data engine for list, lookup, fieldmap and tablemap queries; Query sets it to
    ''' 1 for the lists it generates itself.
    ''' </summary>
    Public Timestamp As Integer

    Public Sub New(oDataBlock As clDataBlock, oTagHandler As clTagHandler, oIdentifier As clRowIdentifier, strLocationNameForError As String)
        Datablock = oDataBlock
        TagHandler = oTagHandler
        Identifier = oIdentifier
        LocationNameForError = strLocationNameForError

        ' The array order is the priority order, so a tag handler holding both "lookup" and "list"
        ' yields "list".
        For Each strListType As String In {"list", "lookup", "fieldmap", "tablemap", "printers", "terms", "years", "enum", "portals"}
            If oTagHandler.Exists(strListType) Then
                Type = strListType
                Exit For
            End If
        Next
        'determine what function to use
        If IsNotEmpty(Type) Then
            Key = oTagHandler(Type)
            'check if there is any other info needed to specify the list
            For Each strListInfo As String In {"filter", "listfilter"}
                Key &= "_" & oTagHandler(strListInfo)
            Next
            Select Case Type
                Case "list"
                    'special case list
                    GetList()
                    ' Replacing the key with the SQL text makes lists whose tags produce the same
                    ' query share one key, including any filter and sort parts built in.
                    Key = SQL.GetSQL
                Case "lookup"
                    GetLookup()
                    Key = SQL.GetSQL
                Case "fieldmap"
                ' These types build nothing here; Query produces their rows directly.
                Case "tablemap"
                Case "printers"
                Case "terms"
                Case "years"
                Case "enum"
                Case "portals"
            End Select
        End If
    End Sub

    Public Sub SetFilterIdentifier(strKey As String, strOwner As String)
        If Type = "lookup" Then
            ' Lookup queries filter on these fixed field IDs, while other queries use the key and
            ' owner fields of their FROM table.
            SQL.Where.AddSimplePart("73801", strKey)
            SQL.Where.AddSimplePart("73999", strOwner)
        Else
            SQL.Where.AddSimplePart(SQL.From.Table.KeyField, strKey)
            SQL.Where.AddSimplePart(SQL.From.Table.OwnerField, strOwner)
        End If
    End Sub

    Public Sub SetFilterSearch(strSearch As String)
        ' Created with AND logic and then switched to OR, so the group matches a row when any
        ' selected field contains the search text; the group is then ANDed as one part of the
        ' outer condition.
        Dim oSearchFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
        oSearchFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
        For Each oField As ISQL In SQL.Fields
            ' Each selected field is cast to FieldMap.Entry to get its field ID.
            oSearchFilter.AddSimplePart(DirectCast(oField, FieldMap.Entry).FieldID, strSearch, enClause_Operator.Clause_Contains)
        Next
        SQL.Where.Parts.Add(oSearchFilter)
    End Sub

    Public Function Query() As clDataEngine.clGetListData
        Select Case Type
            Case "list"
                'special case list
                Dim Result As clDataEngine.clGetListData = Datablock.GetDataEngine.GetListNew(SQL, -1, Timestamp)

                ' The unsaved row is added when the mode is enAlways, or when the mode is
                ' enOnlyIfNoRowsExist and the query returned no rows.
                If Datablock.ListUnsavedRows = clDataBlock.enListUnsavedRowsMode.enAlways OrElse (Result.Rows.Count = 0 AndAlso Datablock.ListUnsavedRows = clDataBlock.enListUnsavedRowsMode.enOnlyIfNoRowsExist) Then
                    ' The first two characters of the list tag are the table ID, as in GetList.
                    Dim strTableID As String = Left(TagHandler("list"), 2)
                    If Datablock.Rows.ContainsKey(Datablock.TableMap(strTableID)) Then
                        Dim oRowAdd As clRowData = Datablock.Rows(Datablock.TableMap(strTableID))
                        ' Only a row still in the enPreparedForAdding state is appended to the
                        ' result.
                        If oRowAdd.Status = clRowData.enRowStatus.enPreparedForAdding Then Result.Rows.Add(oRowAdd)
                    End If
                End If

                Return Result

            Case "lookup"
                Dim Result As clDataEngine.clGetListData = Datablock.GetDataEngine.GetListNew(SQL, -1, Timestamp)
                For Each oRD As clRowData In Result.Rows
                    ' The field count is recorded before the key is assigned; if assigning the key
                    ' added a field, the last field is removed so each row keeps its original
                    ' field count.
                    Dim intFieldCount As Integer = oRD.Fields.Count
                    oRD.Key = MakeText(oRD.RawData(0))
                    If oRD.Fields.Count > intFieldCount Then
                        oRD.Fields.RemoveAt(oRD.Fields.Count - 1)
                    End If
                Next
                Return Result

            Case "fieldmap"
                ' The filter tag wins over listfilter, and the chosen text is trimmed.
                Dim strFilter As String = Trim(Coalesce(TagHandler("filter"), TagHandler("listfilter")))
                Return Datablock.GetDataEngine.GetFieldList(Datablock, TagHandler("fieldmap"), strFilter, Timestamp)

            Case "tablemap"
                Dim strFilter As String = Trim(Coalesce(TagHandler("filter"), TagHandler("listfilter")))
                Return Datablock.GetDataEngine.GetTableList(Datablock, strFilter, Timestamp)

            Case "printers"
                ' Lists generated in memory set Timestamp to 1 instead of taking it from the data
                ' engine.
                Timestamp = 1
                Return clPrintJob.GetPrintersData


            Case "terms"
                Timestamp = 1
                Dim strFilter As String = Trim(Coalesce(TagHandler("filter"), TagHandler("listfilter")))
                Return GetEnumAsListData(GetType(clCalcTerms.enCalcTermTypes), strFilter)

            Case "years"
                Timestamp = 1
                Return GetYears()

            Case "enum"
                Timestamp = 1
                Dim strFilter As String = Trim(Coalesce(TagHandler("filter"), TagHandler("listfilter")))
                Return GetEnumAsListData(TagHandler("enum"), strFilter)

            Case "portals"
                Timestamp = 1
                Dim List As List(Of String) = GetPortalKeys()
                Dim Result As New clDataEngine.clGetListData
                ' Each portal key becomes one row, and the result is stamped with the current
                ' time.
                For Each Key In List
                    Result.AddRow(Key)
                Next
                Result.Timestamp = RightNow()
                Return Result
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function CheckIfFlag() As Boolean
        Dim t As System.Type = Nothing
        Select Case Type
            Case "enum"
                ' A name that already starts with "eAgentur." has only its last dot turned into
                ' "+". For example, "eAgentur.clX.enY" becomes "eAgentur.clX+enY", the reflection
                ' form of a nested type, which is then searched for in every loaded assembly.
                If TagHandler("enum").StartsWith("eAgentur.") Then
                    Dim strTypeName As String = TagHandler("enum")
                    Dim intPos As Integer = strTypeName.LastIndexOf("."c)
                    strTypeName = strTypeName.Remove(intPos, 1).Insert(intPos, "+")
                    t = (From oAss In AppDomain.CurrentDomain.GetAssemblies() Where oAss.GetType(strTypeName) IsNot Nothing Select oAss.GetType(strTypeName)).FirstOrDefault
                Else
                    ' Otherwise "eAgentur." is prefixed, every dot becomes "+", and the executing
                    ' assembly is searched case-insensitively without throwing when nothing
                    ' matches.
                    t = System.Reflection.Assembly.GetExecutingAssembly.GetType("eAgentur." & TagHandler("enum").Replace(".", "+"), False, True)
                End If
                If t Is Nothing Then
                    LogError("clDataListFactory.CheckIfFlag", "CheckIfFlag enum not found: " & TagHandler("enum"), Nothing)
                    Return False
                End If
                ' Only attributes declared on the enum type itself are checked, not inherited
                ' ones.
                Return t.GetCustomAttributes(GetType(FlagsAttribute), False).Length > 0
            Case "lookup"
                ' For lookups the answer is a value read through GetDom with the lookup tag
                ' appended to the selector, converted with MakeBool.
                Return MakeBool(Datablock.GetDom("79801", enDOMFunction.DOMFirst, "79000," & TagHandler("lookup"), Nothing, Nothing, False))
        End Select
        Return False
    End Function
    Private Function GetYears() As clDataEngine.clGetListData
        Dim result As New clDataEngine.clGetListData
        ' The first years value is the start and the second is the end; they default to 1990 and
        ' "+1".
        Dim Params As New List(Of String)(TagHandler.ItemValues("years"))
        Dim intStart As Integer = CalcYear(If(Params.Count > 0, Params(0), "1990"))
        Dim intEnd As Integer = CalcYear(If(Params.Count > 1, Params(1), "+1"))
        ' The range is inclusive, so values "-2" and "+0" give the current year and the two before
        ' it; a start after the end gives no rows.
        For i As Integer = intStart To intEnd
            Dim year As String = i.ToString
            ' The year text is used as the row identifier key and for both other constructor
            ' arguments.
            result.Rows.Add(New clRowData(New clRowIdentifier(year, Nothing, DummyTable), year, year))
        Next
        result.Timestamp = RightNow()
        Return result
    End Function
    Private Function CalcYear(strYear As String) As Integer
        ' A leading sign makes the rest an offset from the current year. For example, "-5" gives
        ' the current year minus 5; text without a sign is taken as an absolute year.
        If strYear.Left(1) = "-" Then
            Return Date.Today.Year - MakeInt(strYear.Substring(1))
        ElseIf strYear.Left(1) = "+" Then
            Return Date.Today.Year + MakeInt(strYear.Substring(1))
        End If
        Return MakeInt(strYear)
    End Function
    Public Sub GetList()
        Dim strList As String = TagHandler("list")
        Dim strTableID As String = Left(strList, 2)
        ' A table ID missing from TableMap leaves SQL unset.
        If TableMap.ContainsKey(strTableID) Then
            'determine fields in list
            If strList.Length = 2 Then strList = Settings.DBProps(strTableID, False, False)
            'special case pseudo tables: not lookuptables but something is in the list without comma -> also use this as search field
            If Not strList.Contains(",") Then strList &= "," & strList

            SQL = New clSQLQueryNew(enSqlFlags.None)
            SQL.From.Table = TableMap(strTableID)
            ' Every comma-separated part becomes a selected field; a single field doubled above is
            ' therefore selected twice.
            For Each strField As String In Split(strList, ",", -1, CompareMethod.Text)
                SQL.Fields.Add(strField)
            Next

            'filter identifier
            If TagHandler.Exists("listall") = False OrElse MakeInt(TagHandler("listall")) = 0 Then
                ' Table "21" is left out of owner filtering here, just as "H0" is in the mandator
                ' branch.
                If TableMap(strTableID).OwnerType = enOwnerType.enOwnerProdukt AndAlso strTableID <> "21" Then
                    If Identifier IsNot Nothing Then
                        If Identifier.Table IsNot Nothing AndAlso Identifier.Table.OwnerType = enOwnerType.enOwnerProdukt Then
                            ' An identifier with an empty owner is replaced by the first row of
                            ' the xTbl.PR table before filtering.
                            If IsEmpty(Identifier.Owner) Then Identifier = Datablock.GetFirstRow(xTbl.PR.Table)
                            If Identifier IsNot Nothing Then
                                ' The filter field is the table ID followed by "999". For example,
                                ' table "61" filters on "61999".
                                SQL.Where.AddSimplePart(strTableID & "999", Identifier.Owner)
                            End If
                        ElseIf Identifier.Table IsNot Nothing AndAlso Identifier.Table.OwnerType = enOwnerType.enOwnerMandant Then
                            If Identifier.TableID <> "24" Then
                                If IsEmpty(Identifier.Key) Then Identifier = Datablock.GetFirstRow(xTbl.MN.Table)
                                If Identifier IsNot Nothing Then
                                    SQL.Where.AddSimplePart(strTableID & "999", Identifier.Owner)
                                End If
                            Else
                                ' For an identifier from table "24", the identifier's own key is
                                ' the filter value rather than its owner.
                                If Identifier IsNot Nothing Then SQL.Where.AddSimplePart(strTableID & "999", Identifier.Key)
                            End If
                        End If
                    End If
                ElseIf TableMap(strTableID).OwnerType = enOwnerType.enOwnerMandator AndAlso strTableID <> "H0" Then
                    If Identifier IsNot Nothing AndAlso Identifier.Table IsNot Nothing AndAlso Identifier.Table.OwnerType = enOwnerType.enOwnerMandator Then
                        If IsEmpty(Identifier.Owner) Then Identifier = Datablock.GetFirstRow(xTbl.MO.Table)
                        If Identifier IsNot Nothing Then
                            SQL.Where.AddSimplePart(strTableID & "999", Identifier.Owner)
                        End If
                    End If
                ElseIf TableMap(strTableID).OwnerType = enOwnerType.enOwnerMandant Then
                    If Identifier IsNot Nothing AndAlso Identifier.Table IsNot Nothing Then
                        If IsEmpty(Identifier.Owner) Then Identifier = Datablock.GetFirstRow(xTbl.PR.Table)
                        If Identifier IsNot Nothing Then
                            ' For identifiers from tables "2A", "23" and "24", the identifier's
                            ' key is the filter value; for all other tables its owner is used.
                            If Identifier.TableID.IsAnyOf({"2A", "23", "24"}) Then
                                If Identifier IsNot Nothing Then SQL.Where.AddSimplePart(strTableID & "999", Identifier.Key)
                            ElseIf Identifier IsNot Nothing Then
                                SQL.Where.AddSimplePart(strTableID & "999", Identifier.Owner)
                            End If
                        End If
                    End If
                End If
            End If

            'sort
            'special case sort field(s) (if it exist)
            If TagHandler.Exists("sort", "listsort") Then
                ' The sort tag wins over listsort, and each of its values is added as a sort field
                ' in order.
                For Each strSort As String In IIf(TagHandler.Exists("sort"), TagHandler.ItemValues("sort"), TagHandler.ItemValues("listsort"))
                    SQL.Sort.Add(strSort, Nothing)
                Next
            Else
                ' Without sort tags the first five characters of the field list become the sort
                ' field; for "61801,61802" that is "61801".
                SQL.Sort.Add(Left(strList, 5), Nothing)
            End If

            'hideold
            If TagHandler.Exists("hideold") Then
                HiddenFieldID = TagHandler("hideold")
                ' An empty hideold value selects a default field per table, and tables not listed
                ' leave it empty so that no field is added.
                If String.IsNullOrEmpty(HiddenFieldID) Then
                    'no value given - use the default field of the table
                    Select Case strTableID
                        Case "97" : HiddenFieldID = "97800"
                        Case "73" : HiddenFieldID = "73804"
                        Case "A0" : HiddenFieldID = "A0805"
                        Case "61" : HiddenFieldID = "61819"
                        Case "21" : HiddenFieldID = "21824"
                        Case "29" : HiddenFieldID = "29805"
                        Case "8C" : HiddenFieldID = "8C801"
                        Case "23" : HiddenFieldID = "23811"
                        Case "7S" : HiddenFieldID = "7S803"
                        Case "6U" : HiddenFieldID = "6U807"
                        Case "7N" : HiddenFieldID = "7N806"
                        Case "7P" : HiddenFieldID = "7P803"
                        Case "24" : HiddenFieldID = "24899"
                    End Select
                End If
                If IsNotEmpty(HiddenFieldID) Then
                    SQL.Fields.Add(HiddenFieldID)
                End If
            End If

            'filterstirngs
            Dim strFilter As String = Trim(Coalesce(TagHandler("filter"), TagHandler("listfilter")))
            If IsNotEmpty(strFilter) Then
                ' The identifier's field data is passed to the filter parser only when an
                ' identifier exists; otherwise Nothing is passed.
                SQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(Datablock, strFilter, Nothing, Identifier?.ToFieldDataList)))
            End If

            Dim QuerySearch As String = Trim(Coalesce(TagHandler("query")))
            If IsNotEmpty(QuerySearch) Then
                ' The query search covers every selected field, including a hideold field added
                ' above.
                SQL.Where.Parts.Add(New clSQLQueryNew.clConditionSearchMultipleFields(Datablock, SQL.Fields, QuerySearch))
            End If

            ' A B0 query that has no other condition by this point gets a condition that field
            ' B0895 is empty or null.
            If strTableID = "B0" AndAlso SQL.Where.Parts.Count = 0 Then
                SQL.Where.AddSimplePart("B0895", "", enClause_Operator.Clause_EqualOrNull)
            End If

            If TagHandler.Exists("distinct") AndAlso MakeInt(TagHandler("distinct")) <> 0 Then SQL.Distinct = True

            ' Only listall = 2 skips the rights filter, so listall = 1 drops owner filtering but
            ' keeps the rights condition.
            If TagHandler.Exists("listall") = False OrElse MakeInt(TagHandler("listall")) <> 2 Then
                'Wenn für Tabelle ein Filter existiert - hinzufügen
                RightsManager.AddFilterConditionToFilter(Datablock, strTableID, SQL.Where)
            End If
        End If
    End Sub

    Public Sub GetLookup()
        ' The default lookup list is loaded only when it is not already available.
        If LookupList.GetList(TagHandler("lookup"), False, "") Is Nothing Then
            LookupList.LoadDefaultList(Datablock, TagHandler("lookup"))
        End If


        If TagHandler.Exists("lookupfields") Then
            ' The lookupfields values limit the selected columns; without them the data engine's
            ' default columns are used.
            SQL = clDataEngine.GetLookupList(TagHandler("lookup"), TagHandler.ItemValues("lookupfields"), True)
        Else
            SQL = clDataEngine.GetLookupList(TagHandler("lookup"), Nothing, True)
        End If


        HiddenFieldID = "73804"

        'eine zusätzliche Sortierung über fieldmap einbauen
        If TagHandler.Exists("sort") Then
            ' A sort tag replaces the lookup's existing sort instead of adding to it.
            SQL.Sort.Clear()
            For Each strSort As String In TagHandler.ItemValues("sort")
                SQL.Sort.Add(strSort, Nothing)
            Next

        End If

        'filterstirngs
        If TagHandler.Exists("filter") Then
            SQL.Where.Parts.Add(New clSQLQueryNew.clConditionComplex(clDataEngine.ParseWhereClause(Datablock, TagHandler("filter"), Nothing, Nothing)))
        End If
    End Sub
End Class
