''' <summary>
''' Builds SQL text for record searches and duplicate detection over one table from TableMap. Search
''' options, each a field, value, mode, sort weight and tier, are added through AddSearchOption or
''' by the shared CreateFindRecordObject, which turns each word of a search string into its own
''' tier. GetSQL puts tier-0 conditions straight into the WHERE filter and adds every higher tier as
''' one OR group. It sorts by weighted Levenshtein scores of the tier-0 values, and Find runs that
''' query and reads key and owner back. GetDuplicatesSQL instead fills one of two SQL templates that
''' group records by a match key and rank pairs by similarity.
''' </summary>
Public Class clFindRecord
    Inherits clManagedClass
    ''' <summary>
    ''' One search condition as GetSQL consumes it. Tier 0 conditions are scored for sorting and go
    ''' into the main WHERE filter, while each higher tier forms an OR group of its own.
    ''' </summary>
    Structure structSearchOption
        Dim FieldID As String
        Dim Value As String
        Dim SearchMode As enSearchMode
        Dim SortWeight As Integer
        Dim Tier As Integer
    End Structure
    ''' <summary>
    ''' Filled by AddSearchOption and read by GetSQL in insertion order.
    ''' </summary>
    Public SearchOptions As New List(Of structSearchOption)

    ''' <summary>
    ''' Resolved once in the constructor from the table ID. Every generated query selects from this
    ''' table and uses its key and owner fields.
    ''' </summary>
    Public Table As TableMap.Entry
    ''' <summary>
    ''' Output columns for GetSQL, placed after key and owner. The duplicate queries use only the
    ''' FieldMap.Entry items of this list, for columns, match key and score.
    ''' </summary>
    Public Fields As New List(Of ISQL)
    Public SearchString As String


    ''' <summary>
    ''' GetSQL requests one row more than this, e.g. 500 becomes 501, so a caller can tell that more
    ''' rows matched than the limit allows.
    ''' </summary>
    Public MaxRecords As Integer = 500
    ''' <summary>
    ''' Dieser Filter wird immer mitgegeben
    ''' </summary>
    Public StaticFilter As clSQLQueryNew.clFilter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)

    ''' <summary>
    ''' DataBlock goes to the base class and later supplies the data engine in Find and the context
    ''' for AddStaticFilter; the table entry is looked up by ID.
    ''' </summary>
    Public Sub New(ByVal DataBlock As clDataBlock, ByVal strTableID As String)
        MyBase.New(DataBlock)
        Table = TableMap(strTableID)
    End Sub

    ''' <summary>
    ''' The option is stored only if the field is in the table's field map and the value is
    ''' non-empty. Otherwise an error message is shown and nothing is added.
    ''' </summary>
    Public Sub AddSearchOption(ByVal strFieldID As String, ByVal strValue As String, ByVal lSortWeight As Integer, ByVal lSearchMode As enSearchMode, ByVal nTier As Integer)
        If Table.FieldMap.ContainsKey(strFieldID) AndAlso Not String.IsNullOrEmpty(strValue) Then
            Dim entry As New structSearchOption
            entry.FieldID = strFieldID
            entry.Value = strValue
            entry.SearchMode = lSearchMode
            entry.SortWeight = lSortWeight
            entry.Tier = nTier
            SearchOptions.Add(entry)
        Else
            ShowError(_TF("Feld {0} ist nicht in der Fieldmap enthalten!", strFieldID))
        End If
    End Sub

    ''' <summary>
    ''' Assembles a clSQLQueryNew and returns its optimized SQL text. The column order key, owner,
    ''' then Fields is what Find relies on.
    ''' </summary>
    Public Function GetSQL() As String
        Dim SQLQuery As New clSQLQueryNew
        With SQLQuery
            .From.Table = Table
            .Fields.Add(Table.KeyField)
            .Fields.Add(Table.OwnerField)
            ''add data for column names, but also for the view
            .Fields.AddRange(Fields)
        End With
        ' Collects Levenshtein score entries for tier-0 options. It is added as one sort entry
        ' after the plain sorts, and only if it holds any entries.
        Dim oScoreList As New clSQLQueryNew.clSortList.clLevenstheinSortListEntry

        ' Index 0 is the query's own WHERE filter, so tier-0 parts land directly in it. Higher
        ' indices hold tier groups created on demand.
        Dim StaticFilters As clSQLQueryNew.clFilter() = {SQLQuery.Where}
        If StaticFilter IsNot Nothing AndAlso StaticFilter.Parts.Count > 0 Then
            SQLQuery.Where.Parts.Add(StaticFilter)
        End If

        ' Returns the filter for a tier, growing the array to that index when needed; a new tier
        ' group is satisfied by any one of its conditions. Indices skipped while growing stay
        ' Nothing, which the merge loop below checks for.
        Dim GetNewFilter As Func(Of Integer, clSQLQueryNew.clFilter) = Function(nTier As Integer)
                                                                           If StaticFilters.GetUpperBound(0) < nTier Then
                                                                               ReDim Preserve StaticFilters(nTier)
                                                                               ' Created with AND and switched to OR on the next
                                                                               ' line, so OR is the logic that takes effect.
                                                                               StaticFilters(nTier) = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
                                                                               StaticFilters(nTier).Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
                                                                           End If
                                                                           Return StaticFilters(nTier)
                                                                       End Function

        ' For table B0, tier 0 also requires both fields B0895 and B06B0 to equal the empty value
        ' or be null.
        If Table.TableID = "B0" Then
            GetNewFilter(0).AddSimplePart(New clRowData.clFieldData("B0895", ""), enClause_Operator.Clause_EqualOrNull)
            GetNewFilter(0).AddSimplePart(New clRowData.clFieldData("B06B0", ""), enClause_Operator.Clause_EqualOrNull)
        End If

        For Each entry In SearchOptions

            Dim Field As FieldMap.Entry = FieldMap(entry.FieldID)
            ' A field from another table needs a join: first a direct join from the main table,
            ' otherwise a join from a table already in the FROM list. The table is added as a left
            ' join with whatever join was found, possibly Nothing.
            If Field.TableID <> Table.TableID Then
                Dim Join As JoinMapEntry = Table.GetPossibleJoin(Field.Table)
                If Join Is Nothing Then
                    For Each strTablename In SQLQuery.From.Joins.Keys
                        Join = TableMap(strTablename).GetRelevantJoin(Field.Table)
                        If Join IsNot Nothing Then Exit For
                    Next
                End If
                SQLQuery.From.AddTable(Field.Table, JOIN_TYPE.LEFT_JOIN, Join)
            End If
            With GetNewFilter(entry.Tier)


                ' entry is a copy of the stored structure, so replacing * with % changes only this
                ' pass; the changed value also goes into the score entry below. For example "Mai*"
                ' becomes a LIKE on "Mai%".
                If InStr(entry.Value, "*") > 0 Then
                    entry.Value = Replace(entry.Value, "*", "%")
                    ' Phone-format fields get the telephone condition instead of a plain LIKE.
                    If Field.FieldFormat = "TEL" Then
                        .Parts.Add(New clSQLQueryNew.clConditionTelNo(Field, entry.Value))
                    Else
                        Dim oFieldData = New clRowData.clFieldData(Field, entry.Value) With {.RawValue = entry.Value}
                        .Parts.Add(New clSQLQueryNew.clCondition(oFieldData, enClause_Operator.Clause_Like))
                    End If
                Else
                    ' Dates that MakeDate reads as earlier than 1900-01-01 add no condition, yet
                    ' at tier 0 the option still feeds the sort below.
                    If Field.FieldType = enFieldType.enDate Then
                        If MakeDate(entry.Value) >= #1/1/1900# Then
                            .AddSimplePart(New clRowData.clFieldData(Field, entry.Value))
                        End If
                    Else
                        ' Values without wildcard use the option's mode: plain comparison, a
                        ' digits-only condition or a Soundex condition.
                        Select Case entry.SearchMode
                            Case enSearchMode.enDefault
                                .AddSimplePart(New clRowData.clFieldData(Field, entry.Value))
                            Case enSearchMode.enOnlyNumbers
                                .Parts.Add(New clSQLQueryNew.clConditionNumbers(Field, entry.Value))
                            Case enSearchMode.enPhonetic
                                .Parts.Add(New clSQLQueryNew.clConditionSoundex(Field, entry.Value))
                        End Select
                    End If
                End If
            End With
            ' Only tier-0 options affect ordering: digits-only options sort by the field itself,
            ' all others add a weighted Levenshtein score against the value.
            If entry.Tier = 0 Then
                If entry.SearchMode <> enSearchMode.enOnlyNumbers Then
                    oScoreList.List.Add(New clSQLQueryNew.clSortList.clLevenstheinSortListEntry.clScoreListEntry(Field, entry.Value, entry.SortWeight))
                Else
                    SQLQuery.Sort.Add(New clSQLQueryNew.clSortList.clSortListEntry(Field))
                End If
            End If
        Next

        ' Tier groups start at 1 because tier 0 is already the WHERE filter. Empty and
        ' never-created groups are skipped, and each remaining group is added as one part.
        For i = 1 To StaticFilters.GetUpperBound(0)
            Dim Filter As clSQLQueryNew.clFilter = StaticFilters(i)
            If Filter IsNot Nothing AndAlso Filter.Parts.Count > 0 Then
                SQLQuery.Where.Parts.Add(Filter)
            End If
        Next
        ' The score sort comes after the digits-only sorts added in the loop.
        If oScoreList.List.Count > 0 Then
            SQLQuery.Sort.Add(oScoreList)
        End If

        SQLQuery.From.Type = JOIN_TYPE.LEFT_JOIN
        SQLQuery.MaxRecords = MaxRecords + 1

        Return clSQLOptimizer.Optimize(SQLQuery)
    End Function

    ''' <summary>
    ''' Parses the filter text into StaticFilter, which GetSQL adds to the WHERE of every query once
    ''' it holds parts. It has to be called before GetSQL to take effect.
    ''' </summary>
    Public Sub AddStaticFilter(ByVal filter As String)
        Me.StaticFilter.AddWhereClausePart(DataBlock, filter)
    End Sub

    ''' <summary>
    ''' Tables 10, 50, 13 and 11 use the address-model template when the UseNewAddresses setting is
    ''' on. Every other table, and these four with the setting off, use the generic template.
    ''' </summary>
    Public Function GetDuplicatesSQL(ByVal KeysToCheck As String()) As String
        Dim SQL As String
        If IsOneOf(Table.TableID, {"10", "50", "13", "11"}) AndAlso Settings.DBProps.UseNewAddresses.Value Then
            SQL = GetDuplicatesSqlNewAddressModel(KeysToCheck)
        Else
            SQL = GetDuplicatesSqlNormal(KeysToCheck)
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Address records are matched on a fixed key of birth date, postcode digits and Metaphone
    ''' codes of first and last name. Only records not flagged to ignore, without parent, with
    ''' address type Art 0 and linked to this table through its {8}_AddressID column are counted.
    ''' ROW_NUMBER numbers each key's records by ID. Groups with more than one record yield the
    ''' first ID, the second, and up to six more '|'-prefixed IDs, so at most eight records per
    ''' group appear. Rows are ranked by the similarity of the first two records.
    ''' </summary>
    Public Function GetDuplicatesSqlNewAddressModel(ByVal KeysToCheck As String()) As String
        Dim SQL = "WITH Duplicates (ID, ID2, ID3, ID4, ID5, ID6, ID7, ID8, Owner, K)
AS (
	SELECT 
		  MAX(CASE WHEN Dup = 1 THEN ID ELSE '' END)
		, MAX(CASE WHEN Dup = 2 THEN ID ELSE '' END)
		, MAX(CASE WHEN Dup = 3 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 4 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 5 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 6 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 7 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 8 THEN '|' + ID ELSE '' END)
		, Owner
		, K
	FROM 
	(
		SELECT ID, Owner, K, Dup = ROW_NUMBER() OVER (PARTITION BY K ORDER BY ID)
			FROM (
				SELECT ID = AD_ID, Owner = AD_Owner,  K =  Convert(VARCHAR(100), IsNull(O.AD_GebDat, ''))
								+ '|' +  dbo.OnlyNumbers(O.AD_PLZ)
								+ '|' +  dbo.Metaphone(O.AD_Vorname)
								+ '|' +  dbo.Metaphone(O.AD_Nachname)
				FROM Agentur_AD_Adressen AS O
				INNER JOIN Agentur_TA_AdressTypen ta ON ta.TA_ID = AD_Typ AND ta.TA_Owner = AD_Owner
				WHERE AD_DupIgnore=0 AND COALESCE(AD_ParentID,'')='' AND ta.TA_Art =0
			) data 	
	) AS data2 
	INNER JOIN {3} ON {8}_AddressID = ID AND {2} = Owner 
	GROUP BY Owner, K
	HAVING COUNT(*)>1 
)
SELECT TOP " & Settings.DBProps.DeDuplicateMaxRecords.Value & " ID, Owner, {1}
	, O.{0}
	, Duplikate = ID2 + ID3 + ID4 + ID5 + ID6 + ID7 + ID8
FROM Duplicates
LEFT JOIN Agentur_AD_Adressen O ON O.AD_ID = ID  AND O.AD_Owner = Owner
LEFT JOIN Agentur_AD_Adressen D ON D.AD_ID = ID2 AND D.AD_Owner = Owner
INNER JOIN {3} ON {8}_AddressID = ID AND {2} = Owner 
WHERE ID2 != ''
ORDER BY  ({4}) desc
"

        ' Only FieldMap entries in Fields take part; other ISQL items are left out.
        Dim Fields = Me.Fields.OfType(Of FieldMap.Entry).ToList
        ' Joined with ", O." because the template already writes the first "O.". For fields Name
        ' and City this yields "Name, O.City", read as "O.Name, O.City".
        Dim strColumnList = String.Join(", O.", Fields.ConvertAll(Of String)(Function(f) f.RealFieldName))

        ' One LevenshteinScore term per field compares the first record O with the second record
        ' D, weighted by the field's SearchWeight, with the terms joined by +. For example: "
        ' dbo.LevenshteinScore(O.Name, D.Name, 3)".
        Dim strScorePart = String.Join("								+ ", Fields.ConvertAll(Of String)(Function(f) String.Format(" {1}(O.{0}, D.{0}, {2})" & vbCrLf, f.RealFieldName, "dbo.LevenshteinScore", f.SearchWeight)).ToArray)

        ' Builds the match-key expression per field by its search mode: the value as VARCHAR(100)
        ' with null as empty, digits only, or its Metaphone code, joined with '|'.
        Dim strKeyPart = String.Join("							+ '|' + ", Fields.ConvertAll(Of String)(Function(f)
                                                                                      Dim strConvert = ""
                                                                                      Select Case f.SearchMode
                                                                                          Case enSearchMode.enDefault
                                                                                              strConvert = "CONVERT(VARCHAR(100), IsNull(O.{0}, ''))"
                                                                                          Case enSearchMode.enOnlyNumbers
                                                                                              strConvert = "dbo.OnlyNumbers(O.{0})"
                                                                                          Case enSearchMode.enPhonetic
                                                                                              strConvert = "dbo.Metaphone(O.{0})"
                                                                                      End Select
                                                                                      Return String.Format(" " & strConvert & vbCrLf, f.RealFieldName)
                                                                                  End Function).ToArray)


        Dim KeyConst As String = ""
        Dim strKeyConst2 = ""
        ' Each key is wrapped in single quotes, with embedded quotes doubled and Nothing turned
        ' into an empty string. For example, {"A1", "O'B"} gives IN ('A1', 'O''B').
        If KeysToCheck IsNot Nothing Then
            KeyConst = "WHERE O." & Table.KeyField.RealFieldName & " IN ('" & String.Join("', '", KeysToCheck.Select(Function(k) If(k, "").Replace("'", "''"))) & "')"
            strKeyConst2 = vbCrLf & " AND D." & Table.KeyField.RealFieldName & " IN ('" & String.Join("', '", KeysToCheck.Select(Function(k) If(k, "").Replace("'", "''"))) & "')"
        End If
        ' First two characters of the key column name, which the template puts before _AddressID.
        ' For example, "XY_ID" gives the column "XY_AddressID".
        Dim TablePrefix = ExtensionMethods.Left(Table.KeyField.RealFieldName, 2)

        ' Placeholders: {0} column list, {1} key column, {2} owner column, {3} SQL table name, {4}
        ' score expression, {5} key expression, {6} and {7} key filters, {8} prefix.
        Return String.Format(SQL, strColumnList, Table.KeyField.RealFieldName, Table.OwnerField.RealFieldName, Table.SQLTableName, strScorePart, strKeyPart, KeyConst, strKeyConst2, TablePrefix)
    End Function

    ''' <summary>
    ''' The match key here comes from the Fields themselves via {5}, and source rows are filtered by
    ''' {6}. The TOP limit sits inside the CTE, so it caps the number of duplicate groups, whereas
    ''' the address-model template caps the final rows.
    ''' </summary>
    Public Function GetDuplicatesSqlNormal(ByVal KeysToCheck As String()) As String
        Dim SQL As String = "WITH Duplicates (ID, ID2, ID3, ID4, ID5, ID6, ID7, ID8, Owner, K)
AS (
	SELECT TOP " & Settings.DBProps.DeDuplicateMaxRecords.Value & "
		  MAX(CASE WHEN Dup = 1 THEN ID ELSE '' END)
		, MAX(CASE WHEN Dup = 2 THEN ID ELSE '' END)
		, MAX(CASE WHEN Dup = 3 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 4 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 5 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 6 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 7 THEN '|' + ID ELSE '' END)
		, MAX(CASE WHEN Dup = 8 THEN '|' + ID ELSE '' END)
		, Owner
		, K
	FROM 
	(
		SELECT ID, Owner, K, Dup = ROW_NUMBER() OVER (PARTITION BY K ORDER BY ID)
		FROM (
			SELECT ID = {1}, Owner = {2}, K = {5}
			FROM {3} O {6}
		) data 
	) data2
	GROUP BY Owner, K
	HAVING COUNT(*)>1
)
SELECT ID, Owner
	, O.{0}
	, Duplikate = ID2 + ID3 + ID4 + ID5 + ID6 + ID7 + ID8
FROM Duplicates
LEFT JOIN {3} O ON O.{1} = ID  AND O.{2} = Owner
LEFT JOIN {3} D ON D.{1} = ID2 AND D.{2} = Owner
ORDER BY  ({4}) DESC"

        Dim Fields = Me.Fields.OfType(Of FieldMap.Entry).ToList
        Dim strColumnList = String.Join(", O.", Fields.ConvertAll(Of String)(Function(f) f.RealFieldName).ToArray)

        Dim strScorePart = String.Join("								+ ", Fields.ConvertAll(Of String)(Function(f) String.Format(" {1}(O.{0}, D.{0}, {2})" & vbCrLf, f.RealFieldName, "dbo.LevenshteinScore", f.SearchWeight)).ToArray)

        Dim strKeyPart = String.Join("							+ '|' + ", Fields.ConvertAll(Of String)(Function(f)
                                                                                      Dim strConvert = ""
                                                                                      Select Case f.SearchMode
                                                                                          Case enSearchMode.enDefault
                                                                                              strConvert = "CONVERT(VARCHAR(100), IsNull(O.{0}, ''))"
                                                                                          Case enSearchMode.enOnlyNumbers
                                                                                              strConvert = "dbo.OnlyNumbers(O.{0})"
                                                                                          Case enSearchMode.enPhonetic
                                                                                              strConvert = "dbo.Metaphone(O.{0})"
                                                                                      End Select
                                                                                      Return String.Format(" " & strConvert & vbCrLf, f.RealFieldName)
                                                                                  End Function).ToArray)


        Dim KeyConst As String = ""
        Dim strKeyConst2 = ""
        If KeysToCheck IsNot Nothing Then
            KeyConst = "WHERE O." & Table.KeyField.RealFieldName & " IN ('" & String.Join("', '", KeysToCheck.Select(Function(k) If(k, "").Replace("'", "''"))) & "')"
            strKeyConst2 = vbCrLf & " AND D." & Table.KeyField.RealFieldName & " IN ('" & String.Join("', '", KeysToCheck.Select(Function(k) If(k, "").Replace("'", "''"))) & "')"
        End If

        ' For table B0, only records whose address type has Art 0 and that are not flagged to
        ' ignore are grouped. WHERE or AND is chosen by whether a key filter already opened the
        ' clause.
        If Table.TableID = "B0" Then
            KeyConst &= If(String.IsNullOrEmpty(KeyConst), " WHERE ", " AND ") & " EXISTS(SELECT TA_ID FROM Agentur_TA_AdressTypen WHERE TA_ID = O.AD_Typ AND TA_Owner = O.AD_Owner AND TA_Art = 0)"
            KeyConst &= " AND AD_DupIgnore != 1"
        End If

        Return String.Format(SQL, strColumnList, Table.KeyField.RealFieldName, Table.OwnerField.RealFieldName, Table.SQLTableName, strScorePart, strKeyPart, KeyConst, strKeyConst2)
    End Function

    ''' <summary>
    ''' Methode wird aufgerufen um die Daten direkt auszulesen.
    ''' </summary>
    ''' <returns>Ergebnisliste</returns>
    ''' <remarks>In einer Liste wird zurückgegeben:
    ''' 1. Key, 2. Owner</remarks>
    Public Function Find() As List(Of clRowIdentifier)
        ' Runs GetSQL through the data block's engine and turns each row into a row identifier.
        ' Column 0 is the key and column 1 the owner, matching GetSQL's column order, and no data
        ' yields an empty list.
        Dim ListlÖ As New List(Of clRowIdentifier)

        Dim DataEngine = DataBlock.GetDataEngine

        Dim SQLQuery As String = GetSQL()


        Dim dummyTotalcount As Boolean = False
        Dim Data = DataEngine.GetListFromQuery(SQLQuery, True, dummyTotalcount, , True)
        If Data IsNot Nothing Then
            For i = LBound(Data, 1) To UBound(Data, 1)
                ListlÖ.Add(New clRowIdentifier(MakeText(Data(i, 0)), MakeText(Data(i, 1)), Table))
            Next
        End If

        Return ListlÖ
    End Function

    ''' <summary>
    ''' Builds a search object from field names, search string and filter values and returns its SQL
    ''' without running it.
    ''' </summary>
    Public Shared Function GetQuery(ByVal Datablock As clDataBlock, ByVal Fields As IEnumerable(Of String), ByVal Table As TableMap.Entry, ByVal strSearchString As String, ByVal FilterValues As Dictionary(Of FieldMap.Entry, String), ByVal nMaxRecords As Integer) As String
        Dim FindRec As clFindRecord = CreateFindRecordObject(Datablock, Fields, Table, strSearchString, FilterValues, nMaxRecords)

        Return FindRec.GetSQL
    End Function
    ''' <summary>
    ''' Each filter field gets a Nothing value, so AddPart skips tier 0 for it and only the
    ''' search-string words create conditions. Duplicate field names make Dictionary.Add throw.
    ''' </summary>
    Public Shared Function CreateFindRecordObject(ByVal Datablock As clDataBlock, ByVal Fields As IEnumerable(Of String), ByVal Table As TableMap.Entry, ByVal strSearchString As String, ByVal Filterfields As IEnumerable(Of String), ByVal nMaxRecords As Integer) As clFindRecord
        Dim Filters As New Dictionary(Of FieldMap.Entry, String)
        For Each strFieldName In Filterfields
            Filters.Add(FieldMap.FieldLookup(strFieldName), Nothing)
        Next
        Return CreateFindRecordObject(Datablock, Fields, Table, strSearchString, Filters, nMaxRecords)
    End Function
    ''' <summary>
    ''' Turns one text value into a search option for one field and tier, choosing mode and
    ''' wildcards by field type and text shape. Empty text adds nothing.
    ''' </summary>
    Private Shared Sub AddPart(ByVal strText As String, ByVal oField As FieldMap.Entry, ByVal oSearch As clFindRecord, ByVal nTier As Integer)
        If Not String.IsNullOrEmpty(strText) Then
            ' Date and timestamp values count only from 1900-01-01 on and are compared plainly.
            If oField.FieldType = enFieldType.enDate OrElse oField.FieldType = enFieldType.enTimeStamp Then
                If MakeDate(strText) >= #1/1/1900# Then
                    oSearch.AddSearchOption(oField.FieldID, strText, oField.SearchWeight, enSearchMode.enDefault, nTier)
                End If
            ElseIf oField.FieldType = enFieldType.enInt OrElse oField.FieldType = enFieldType.enFloat Then
                ' Numeric values that MakeDecimal reads as 0 are dropped, so a search for 0 on a
                ' numeric field adds nothing.
                If MakeDecimal(strText) <> 0 Then
                    oSearch.AddSearchOption(oField.FieldID, strText, oField.SearchWeight, enSearchMode.enDefault, nTier)
                End If
            ElseIf strText.StartsWith("#"c) Then
                If oField Is oField.Table.KeyField Then
                    oSearch.AddSearchOption(oField.FieldID, strText.Substring(1), oField.SearchWeight, enSearchMode.enDefault, nTier)
                End If
            ElseIf oField.SearchMode = enSearchMode.enDefault OrElse nTier > 0 OrElse Len(strText) < 4 OrElse strText.Contains("*") Then
                If nTier <= 0 OrElse (oField.FieldType <> enFieldType.enBool AndAlso oField.FieldType <> enFieldType.enBLOB) Then
                    oSearch.AddSearchOption(oField.FieldID, If(nTier > 0, "*", "") & strText & "*", oField.SearchWeight, oField.SearchMode, nTier)
                End If
            Else
                ' The remaining case is tier-0 text of four or more characters without * on a
                ' non-default-mode field. It passes unchanged, so GetSQL applies that field's
                ' mode.
                oSearch.AddSearchOption(oField.FieldID, strText, oField.SearchWeight, oField.SearchMode, nTier)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only field names known to FieldMap become output columns; others are skipped. Each filter
    ''' field then gets its own value at tier 0 and every search word at word index + 1, so one tier
    ''' collects the same word across all filter fields.
    ''' </summary>
    Public Shared Function CreateFindRecordObject(ByVal Datablock As clDataBlock, ByVal Fields As IEnumerable(Of String), ByVal Table As TableMap.Entry, ByVal strSearchString As String, ByVal FilterValues As Dictionary(Of FieldMap.Entry, String), ByVal nMaxRecords As Integer) As clFindRecord
        Dim Find As New clFindRecord(Datablock, Table.TableID)
        Find.MaxRecords = nMaxRecords
        For Each strFieldName In Fields
            Dim CurrentField As FieldMap.Entry = Nothing
            If FieldMap.TryGetValue(strFieldName, CurrentField) Then
                Find.Fields.Add(CurrentField)
            End If
        Next


        ' Splits on spaces and commas, dropping empty pieces. For example, "Hans, Berlin" puts
        ' "Hans" at tier 1 and "Berlin" at tier 2.
        Dim foo = strSearchString.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)

        For Each Entry In FilterValues
            AddPart(Entry.Value, Entry.Key, Find, 0)
            For i = 0 To foo.GetUpperBound(0)
                AddPart(foo(i), Entry.Key, Find, i + 1)
            Next
        Next
        Return Find
    End Function

    ''' <summary>
    ''' The listed fields drive the duplicate template's columns, match key and score; the result is
    ''' the duplicate SQL for the given keys.
    ''' </summary>
    Public Shared Function GetDuplicatesQuery(ByVal Datablock As clDataBlock, ByVal Fields As IEnumerable(Of String), ByVal Table As TableMap.Entry, ByVal KeysToCheck As String()) As String
        Dim Find As clFindRecord = New clFindRecord(Datablock, Table.TableID)
        For Each strFieldName In Fields

            ' Names of exactly two characters are skipped and not looked up in FieldMap.
            If strFieldName.Length <> 2 Then
                Dim oField As FieldMap.Entry = FieldMap(strFieldName)
                Find.Fields.Add(oField)
            End If
        Next

        Return Find.GetDuplicatesSQL(KeysToCheck)
    End Function
End Class
