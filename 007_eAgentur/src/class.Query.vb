''' <summary>
''' Builds a multi-level list query over a data engine and turns it into a list result or a row
''' stream. Levels holds one array of clQueryLevel entries per tree depth, and each entry carries a
''' table, its joins, display fields, search fields and a static filter. GetFilter ANDs the Exclude
''' filter, every level's non-empty static filter and one OR group per search term;
''' GetSearchCondition fills each group from all levels' search fields. With the enListAllSubEntries
''' flag, hits on deeper levels become IN subqueries on a join key, so parent rows are found through
''' their sub-entries. Mode sets how each term is compared, and ViewMode is read as bit flags.
''' </summary>
Public Class clQuery
       Inherits clSQLQueryNew

	''' <summary>
	''' Engine that GetData and the row streams read from; it is set once in the constructor.
	''' </summary>
	Private moData As clDataEngine

	''' <summary>
	''' One table within a level of the tree: what it shows, what it searches and how it is joined
	''' to the other levels.
	''' </summary>
	Public Class clQueryLevel
           Public StaticFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
		Public AdditionalJoinCondition As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
           Public Fields As clSQLQueryNew.clFieldList = New clSQLQueryNew.clFieldList()
           ''' <summary>
           ''' When this is Nothing, GetSearchCondition sets it to Fields on its first run, so by
           ''' default every displayed field is searched.
           ''' </summary>
           Public SearchFields As clSQLQueryNew.clFieldList = Nothing
		Public Table As mdFieldmap.TableMap.Entry
		Public Join As mdFieldmap.JoinMapEntry
		''' <summary>
		''' When set, AddListAllSubEntriesCondition inner-joins the other table of this join into
		''' the subquery and uses that table as the base for finding the key join.
		''' </summary>
		Public LinkJoin As mdFieldmap.JoinMapEntry

           Public ReadOnly Property RowFields As clRowData.clFieldList
               Get
                   ' A Static local in an instance property gives one list per clQueryLevel
                   ' object: it is built from Fields on the first read, and that same object is
                   ' returned on every later read.
                   Static fms As New clRowData.clFieldList(Fields)
                   Return fms
               End Get
           End Property
	End Class

	''' <summary>
	''' Holds the rows to leave out. The constructor puts it into Where, and GetFilter adds it again
	''' when it has parts.
	''' </summary>
	Public Exclude As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

	''' <summary>
	''' Holds a String, a clRowIdentifier or a clRowIdentifier array. GetSearchCondition ignores any
	''' other type, and Nothing adds no search condition.
	''' </summary>
	Public Search As Object

	''' <summary>
	''' These numeric values are cast straight to enClause_Operator when conditions are built, so
	''' changing them changes the operator used.
	''' </summary>
	Public Enum enListViewQueryMode
		enEquals = 0
		enStartsWith = 19
		enContains = 20
	End Enum

	Public Mode As enListViewQueryMode = enListViewQueryMode.enStartsWith

	''' <summary>
	''' These are bit flags. Only enListAllSubEntries is tested in this class, with a bitwise And.
	''' </summary>
	Public Enum enListViewResultsMode
		enNone = 0
		enListAllSubEntries = 1
		enExpandTreeWhenSomeEntries = 2
		enExpandTreeWhenManyEntries = 4
	End Enum

	Public ViewMode As enListViewResultsMode = enListViewResultsMode.enExpandTreeWhenSomeEntries

       ''' <summary>
       ''' Grows Levels to hold index n and returns that level's array. A missing level 0, or any
       ''' missing level when bWithNewQueryLevel is True, gets one new entry. Other new levels get a
       ''' one-slot array holding Nothing, which GetFilter and GetSearchCondition skip.
       ''' </summary>
       Public Function GetLevel(ByVal n As Integer, Optional bWithNewQueryLevel As Boolean = False) As clQueryLevel()
           If n > Me.Levels.GetUpperBound(0) Then
               ReDim Preserve Me.Levels(n)
           End If
           If Me.Levels(n) Is Nothing Then
               If n = 0 OrElse bWithNewQueryLevel Then
                   Me.Levels(n) = {New clQueryLevel}
               Else
                   Me.Levels(n) = New clQueryLevel(0) {}
               End If
           End If
           Return Me.Levels(n)
       End Function

       ''' <summary>
       ''' Makes sure level nLevel has slot mSubLevel. The array is grown and its new last slot
       ''' filled only when it is too short. For example, length 1 with mSubLevel 2 gives length 3,
       ''' with slot 1 still Nothing and slot 2 new.
       ''' </summary>
       Public Sub CheckSubLevel(nLevel As Integer, mSubLevel As Integer)
           Dim arr As clQueryLevel() = Me.GetLevel(nLevel)
           If arr.Length <= mSubLevel Then
               ReDim Preserve arr(mSubLevel)
               Me.Levels(nLevel) = arr
               Me.Levels(nLevel)(mSubLevel) = New clQueryLevel()
           End If
       End Sub

       ''' <summary>
       ''' Jagged array: the first index is the tree depth and the second picks an entry among those
       ''' side by side at that depth. It starts with one empty slot for level 0.
       ''' </summary>
       Public Levels(0)() As clQueryLevel

       Public Sub New(ByVal oData As clDataEngine)
           MyBase.New(enSqlFlags.None)
           moData = oData

           Me.Where.Parts.Add(Me.Exclude)
       End Sub

       ''' <summary>
       ''' Loads a flat list from the first entry of level 0 and, if a second level exists, from the
       ''' first entry of level 1, using the filter from GetFilter.
       ''' </summary>
       Public Function GetData() As clDataEngine.clGetListData

           Dim oFields As clSQLQueryNew.clFieldList = Me.GetLevel(0)(0).Fields
           ' The query's own Fields are added after level 0's fields in the list passed to the
           ' engine.
           If Me.Fields.Count > 0 Then
               oFields.AddRange(Me.Fields)
           End If

           Return moData.GetListNew(GetLevel(0)(0).Table, If(Me.Levels.Length > 1, Me.GetLevel(1)(0).Table, Nothing), oFields, If(Me.Levels.Length > 1, Me.GetLevel(1)(0).Fields, Nothing), Me.GetFilter(), Me.Sort, Me.MaxRecords, 0, False)
       End Function

       ''' <summary>
       ''' Returns the same row stream as GetRowReader, but the caller's filter takes the place of
       ''' the one GetFilter builds, so Exclude, static filters and Search are not added here.
       ''' </summary>
       Friend Function GetExplicitFilteredData(specialFilter As clSQLQueryNew.clFilter) As clDataEngine.clRowStream

           Return New clDataEngine.clRowStream(moData, Me.Levels, specialFilter, Me.Sort, Me.MaxRecords, False, True, Me.Distinct, Me.SqlFlags)
       End Function

       Public Function GetRowReader() As clDataEngine.clRowStream

           Return New clDataEngine.clRowStream(moData, Me.Levels, Me.GetFilter(), Me.Sort, Me.MaxRecords, False, True, Me.Distinct, Me.SqlFlags)
       End Function

       Private Function GetFilter() As clSQLQueryNew.clFilter
           Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
           oFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_AND
           oFilter.Name = "FilterTree"
           ' Empty groups are left out, so the AND tree holds no empty parts.
           If Me.Exclude.Parts.Count > 0 Then

               oFilter.Parts.Add(Me.Exclude)
           End If

           For Each arrQueryLevels In Me.Levels
               For Each oQueryLevel In arrQueryLevels
                   If oQueryLevel IsNot Nothing Then
                       If oQueryLevel.StaticFilter.Parts.Count > 0 Then
                           oFilter.Parts.Add(oQueryLevel.StaticFilter)
                       End If
                   End If
               Next
           Next

           ' Without splitting, the whole Search value is one term. This also covers Nothing,
           ' which yields no condition, and row identifiers.
           Dim oSearches As Object() = {Me.Search}
           ' In enEquals mode a string is kept whole. Otherwise "Meier, Hans" is split on space,
           ' comma, semicolon and tab into Meier and Hans; each term gets its own OR group and the
           ' groups are ANDed, so a row must match both terms. A blank string yields no terms and
           ' so no search condition.
           If TypeOf Me.Search Is String AndAlso Me.Mode <> enListViewQueryMode.enEquals Then

               'Suche nach Leerzeichen auftrennen und Parts egal in welcher Reihnfolge miteinander "verundn"
               oSearches = mdTypes.MakeText(Me.Search).Split({" ", ",", ";", vbTab}, System.StringSplitOptions.RemoveEmptyEntries)
           End If
           For Each oSearchValue In oSearches
               Dim oSearchFilter As clSQLQueryNew.clFilter = Me.GetSearchCondition(oSearchValue)
               If oSearchFilter.Parts.Count > 0 Then

                   oFilter.Parts.Add(oSearchFilter)
               End If
           Next

           Return oFilter
       End Function

       ''' <summary>
       ''' Builds one OR group for a single search term across all levels and their entries.
       ''' </summary>
       Private Function GetSearchCondition(ByVal oSearch As Object) As clSQLQueryNew.clFilter
           ' The group is created as AND and then switched to OR, so a hit in any searched field
           ' of any level is enough.
           Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
           oFilter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
           oFilter.Name = "SEARCH"

           For nLevel = 0 To Me.Levels.Length - 1
               Dim arrLevel As clQueryLevel() = Me.GetLevel(nLevel)
               For Each oLevel In arrLevel
                   If oLevel IsNot Nothing Then
                       If oLevel.SearchFields Is Nothing Then
                           oLevel.SearchFields = oLevel.Fields
                       End If
                       If oSearch IsNot Nothing Then
                           If TypeOf oSearch Is String Then
                               If oLevel.Table IsNot Nothing Then

                                   Dim oFilterCondition As clSQLQueryNew.clFilter
                                   ' For sub levels in ListAllSubEntries mode, hits go into a
                                   ' separate group that AddListAllSubEntriesCondition turns into
                                   ' an IN subquery. Otherwise they go straight into the OR group,
                                   ' and that later call does nothing.
                                   If nLevel >= 1 AndAlso (Me.ViewMode And enListViewResultsMode.enListAllSubEntries) = enListViewResultsMode.enListAllSubEntries Then
                                       oFilterCondition = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                                       oFilterCondition.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
                                       oFilterCondition.Name = ("HIT" & oLevel.Table.TableID)
                                   Else
                                       oFilterCondition = oFilter
                                   End If

                                   ' A term such as name=Meier or name:Meier is split at the first
                                   ' = or : only, so ort:a=b gives the field ort and the value
                                   ' a=b.
                                   If CStr(oSearch).Contains("=") OrElse CStr(oSearch).Contains(":") Then
                                       Dim sTypedSearch() As String = CStr(oSearch).Split({"="c, ":"c}, 2)
                                       Dim fem As mdFieldmap.FieldMap.Entry = FieldMap.FieldFind(oLevel.Table, sTypedSearch(0))
                                       ' When the field is known, only that field is searched,
                                       ' using the text after the separator.
                                       If fem IsNot Nothing Then
                                           AddSearchCondition(sTypedSearch(1), oFilterCondition, New clSQLQueryNew.clFieldList({fem}))
                                       Else
                                           ' For person tables with the new address setting, the
                                           ' field name is also looked up in the address table and
                                           ' reached through a formatted field path built from the
                                           ' level's table ID and the address field ID.
                                           If Settings.DBProps.UseNewAddresses.Value AndAlso mdTools.IsOneOf(oLevel.Table.TableID, TableMap.PersonTables) Then
                                               fem = FieldMap.FieldFind(xtbl.AD.Table, sTypedSearch(0))
                                               If fem IsNot Nothing Then
                                                   AddSearchCondition(sTypedSearch(1), oFilterCondition, New clSQLQueryNew.clFieldList({String.Format("{0}6B0(B0000|{1})", oLevel.Table.TableID, fem.FieldID)}))
                                               Else
                                                   ' When the field name is unknown, the whole term,
                                                   ' separator included, is searched in all search
                                                   ' fields.
                                                   AddSearchCondition(CStr(oSearch), oFilterCondition, oLevel.SearchFields)
                                               End If
                                           Else
                                               AddSearchCondition(CStr(oSearch), oFilterCondition, oLevel.SearchFields)
                                           End If
                                       End If

                                   Else
                                       AddSearchCondition(CStr(oSearch), oFilterCondition, oLevel.SearchFields)
                                   End If

                                   AddListAllSubEntriesCondition(oFilter, oFilterCondition, oLevel, arrLevel)
                               End If
                           ElseIf TypeOf oSearch Is clRowIdentifier Then

                               ' The identifier is added once for each non-null level entry, so it
                               ' can appear more than once in the OR group.
                               oFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(CType(oSearch, clRowIdentifier)))

                               AddRowIdentifierListAllSubEntriesCondition(oFilter, CType(oSearch, clRowIdentifier), nLevel, oLevel, arrLevel)
                           ElseIf TypeOf oSearch Is clRowIdentifier() Then

                               'Nun werden alle Bedingungen mit OR verknüpft. Dass ist erstmal falsch. D.h. im Fall W_ID muss ein Artikel selbst gewählt werden.
                               For Each oid As clRowIdentifier In CType(oSearch, clRowIdentifier())
                                   oFilter.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oid))

                                   AddRowIdentifierListAllSubEntriesCondition(oFilter, oid, nLevel, oLevel, arrLevel)
                               Next
                           End If
                       End If
                   End If

               Next
           Next

           Return oFilter
       End Function

       ''' <summary>
       ''' Acts only for sub levels in ListAllSubEntries mode. It wraps the identifier in its own
       ''' HIT group, so parent rows are matched through an IN subquery.
       ''' </summary>
       Private Sub AddRowIdentifierListAllSubEntriesCondition(oSearchFilter As clSQLQueryNew.clFilter, oId As clRowIdentifier, nLevel As Integer, oLevel As clQueryLevel, oSameLevels As clQueryLevel())
           If (Me.ViewMode And enListViewResultsMode.enListAllSubEntries) = enListViewResultsMode.enListAllSubEntries AndAlso nLevel >= 1 Then

               Dim oFilterCondition As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
               oFilterCondition.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
               oFilterCondition.Name = ("HIT" & oLevel.Table.TableID)

               oFilterCondition.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oId))

               AddListAllSubEntriesCondition(oSearchFilter, oFilterCondition, oLevel, oSameLevels)
           End If
       End Sub

       ''' <summary>
       ''' Turns a sub level's hit group into key IN (SELECT key FROM level table WHERE hits) and
       ''' ORs it into the search group. It does nothing when both filters are the same object or
       ''' when the hit group is empty.
       ''' </summary>
       Private Sub AddListAllSubEntriesCondition(oSearchFilter As clSQLQueryNew.clFilter, oSubFilter As clSQLQueryNew.clFilter, oLevel As clQueryLevel, oSameLevels As clQueryLevel())
           If oSubFilter IsNot oSearchFilter AndAlso oSubFilter.Parts.Count > 0 Then

               Dim oKey As mdFieldmap.JoinMapEntry = oLevel.Join
               Dim oLinkJoin As mdFieldmap.JoinMapEntry = oLevel.LinkJoin
               Dim oBaseTable = oLevel.Table

               Dim oSelect As New clSQLQueryNew(enSqlFlags.WithNoLock)
               oSelect.From.Table = oLevel.Table

               If oLinkJoin IsNot Nothing Then
                   Dim sLinkTo As String = If(oLevel.Table.TableID = oLinkJoin.Table1, oLinkJoin.Table2, oLinkJoin.Table1)
                   oSelect.From.AddTable(TableMap(sLinkTo), JOIN_TYPE.INNER_JOIN, oLinkJoin)

                   oBaseTable = TableMap(sLinkTo)
               End If
               ' When the level has no join of its own, a join between the base table and some
               ' other level's table is looked for, in either direction.
               If oKey Is Nothing Then
                   For l = 1 To Me.Levels.GetUpperBound(0)
                       Dim oLevelJ = Me.Levels(l)
                       For i As Integer = 0 To oSameLevels.GetUpperBound(0)
                           If oLevelJ(i).Join Is Nothing Then
                               'z.B. 4H0-14(HIT)-14V wird durch 4H0-(14 UND 14V)-14V ersetzt!
                               For Each oLevelK In Me.Levels
                                   For Each oTargetLevel In oLevelK
                                       If oTargetLevel.Table.TableID <> oBaseTable.TableID AndAlso oTargetLevel.Table.GetRelevantJoin(oBaseTable) IsNot Nothing Then
                                           oKey = oTargetLevel.Table.GetRelevantJoin(oBaseTable)
                                           ' Exit For leaves only the innermost loop, so a match
                                           ' in a later level group replaces one found earlier.
                                           Exit For
                                       ElseIf oTargetLevel.Table.TableID <> oBaseTable.TableID AndAlso oBaseTable.GetRelevantJoin(oTargetLevel.Table) IsNot Nothing Then
                                           oKey = oBaseTable.GetRelevantJoin(oTargetLevel.Table)
                                           Exit For
                                       End If
                                   Next
                               Next
                           End If
                       Next
                   Next
               End If
               ' oKey must be set by this point. sTable1 is the join's other side when the base is
               ' one of its tables; for example, a base of Table2 gives Table1, which is joined in
               ' unless it equals the base.
               Dim sTable1 As String = If(oBaseTable.TableID = oKey.Table1, oKey.Table2, oKey.Table1)

               If oBaseTable.TableID <> sTable1 Then
                   oSelect.From.AddTable(TableMap(sTable1), JOIN_TYPE.INNER_JOIN, oKey)
               End If
               ' The subquery returns Field1 values, and the outer query keeps the rows whose
               ' Field2 is among them.
               oSelect.Fields.Add(oKey.Field1)
               oSelect.Where = oSubFilter

               oSearchFilter.Parts.Add(New clSQLQueryNew.clConditionIn(oKey.Field2, oSelect))
           End If

       End Sub

       ''' <summary>
       ''' Adds one condition per usable field to oSubFilter, using Mode as the operator.
       ''' </summary>
       Private Sub AddSearchCondition(ByVal strSearch As String, ByVal oSubFilter As clSQLQueryNew.clFilter, ByVal arrFields As clSQLQueryNew.clFieldList)
           For Each oField In arrFields
               If TypeOf oField Is mdFieldmap.FieldMap.Entry Then
                   Dim oFem As mdFieldmap.FieldMap.Entry = CType(oField, mdFieldmap.FieldMap.Entry)

                   ' Text-like fields always get a condition, while other fields get one only when
                   ' the term is numeric. So "Meier" is not compared with number fields, but "42"
                   ' is compared with all of them.
                   If mdTools.IsOneOf(oFem.FieldType, {enFieldType.enAutoCounterXP, enFieldType.enMemo, enFieldType.enString}) OrElse IsNumeric(strSearch) Then
                       oSubFilter.Parts.Add(New clSQLQueryNew.clCondition(New clRowData.clFieldData(oFem, strSearch), CType(Me.Mode, enClause_Operator)))
                   End If
               ElseIf TypeOf oField Is clSQLQueryNew Then
                   Dim oSelect As clSQLQueryNew = CType(oField, clSQLQueryNew)
                   Dim fem As mdFieldmap.FieldMap.Entry = oSelect.Fields.Item(0)
                   oSubFilter.Parts.Add(New clSQLQueryNew.clCondition(oField, New clRowData.clFieldData(fem, strSearch), CType(Me.Mode, enClause_Operator)))
               End If
           Next

       End Sub
   End Class
