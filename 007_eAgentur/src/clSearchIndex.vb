' Describes one search index and turns it into a single SQL query that flattens the configured
' source fields into id, field and value rows, then feeds those rows to the search engine in
' batches. AfterFill must run first. It builds the field-to-attribute map from the title and rank
' properties, collects the tables those fields touch, and generates the base SQL. IndexData reuses
' that SQL for each batch of pending items, adding a condition from SQLWhere, and replaces the
' matching documents by deleting them and inserting them again. WatchedTables and WatchedFields
' expose the tables and fields gathered during AfterFill.
Option Explicit On
Imports System.Text
Imports eAgentur.xtbl

<TableID("9J")> Public Class clSearchIndex : Inherits clRowObjectsBase
  Public Enum enIndexStatus
    enOffline
    enRebuild
    enLive
  End Enum
  <FieldID("9J801")> Public Property TitleField As String
  <FieldID("9J802")> Public Property Rank1Fields As String
  <FieldID("9J803")> Public Property Rank2Fields As String
  <FieldID("9J804")> Public Property Rank3Fields As String
  <FieldID("9J805")> Public Property Rank4Fields As String
  <FieldID("9J806")> Public Property Rank5Fields As String
  <FieldID("9J810")> Public Property StaticFilter As String
  ''' <summary>
  ''' Number of items per query batch in IndexData. It is set to 1000 there when unset, and loses a
  ''' fifth of its value and is saved after a query-plan failure.
  ''' </summary>
  <FieldID("9J807")> Public Property BulkSize As Integer?
  <FieldID("9J811")> Public Property EnableAISearch As Boolean

  Public Property LastIndexedDataChange As Date
  Public Property Status As enIndexStatus = enIndexStatus.enOffline

  Private moPropertyAssignments As Dictionary(Of String, String)
  ''' <summary>
  ''' Tables of the configured fields, plus any extra tables found inside multi-table field
  ''' expressions in GenerateSql.
  ''' </summary>
  Private moTables As List(Of String)
  ''' <summary>
  ''' Table ID mapped to a join subquery from the index table; SQLWhere uses it to build EXISTS
  ''' checks for changes in that table.
  ''' </summary>
  Private moSubTables As Dictionary(Of String, String)
  Private mstrSQL As String

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(Datablock As clDataBlock)
    MyBase.New(Datablock)
  End Sub

  Public Sub New(Datablock As clDataBlock, strIndexName As String)
    Me.New(Datablock, New clRowIdentifier(strIndexName, SX.Table.DefaultOwner, SX.Table))
  End Sub

  Public Sub New(Datablock As clDataBlock, oIdentifier As clRowIdentifier)
    MyBase.New(Datablock, oIdentifier)
  End Sub

  Public Sub New(Datablock As clDataBlock, oRow As clRowData)
    Mybase.new(Datablock, oRow)
  End Sub

  ''' <summary>
  ''' The order matters because GenerateSql reads all three fields set above it.
  ''' </summary>
  Public Overrides Sub AfterFill()
    moPropertyAssignments = PropertyAssignments()
    moTables = moPropertyAssignments.Keys.Select(Function (fld) FieldMap.FieldLookup(fld).TableID).Distinct.ToList
    moSubTables = New Dictionary(Of String, String)
    mstrSQL = GenerateSQL()
  End Sub

  ''' <summary>
  ''' The row's Key names the indexed table. Attributes are assigned from rank 5 up to the title,
  ''' and later assignments overwrite earlier ones. A field listed in both Rank5Fields and
  ''' TitleField therefore ends up as "title". For example, TitleField "A1" and Rank1Fields "A2, A3"
  ''' give A1=title, A2=data1 and A3=data1.
  ''' </summary>
  Private Function PropertyAssignments() As Dictionary(Of String, String)
    Dim oTable = TableMap.FindTable(Key) : If oTable Is Nothing Then Return Nothing

    Dim arrConfig As New Dictionary(Of String, String)
    If oTable.ContainsCreatedColumns Then
      arrConfig(oTable.CreatedField.FieldID) = "@timestamp"
    End If

    Dim arrAttributes = {"data5", "data4", "data3", "data2", "data1", "title"}
    Dim arrProperties = {Rank5Fields, Rank4Fields, Rank3Fields, Rank2Fields, Rank1Fields, TitleField}

    For i As Integer = 0 To arrAttributes.GetUpperBound(0) 'For each property
      ' Splits on commas and spaces and drops empty entries, so "a, b" and "a,b" both give two
      ' field IDs.
      For Each fld In MakeText(arrProperties(i)).Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries) 'For each field string
        arrConfig(fld) = arrAttributes(i)
      Next
    Next

    Return arrConfig
  End function

  ''' <summary>
  ''' Emits one SELECT per assigned field, joins them with UNION ALL, and wraps the result so that
  ''' each value is tied to an existing row of the index table.
  ''' </summary>
  Private Function GenerateSql() as String
    Dim oTable = TableMap.FindTable(Key)
    Dim arrSql As New List(Of String)

    ' The placeholders are key column, owner column, the literal field ID, the value expression,
    ' the source table, and an optional WHERE clause.
    Dim strFrame As String = "SELECT {0}, {1}, '{2}', {3} FROM {4} WITH (NOLOCK) {5}"

    For Each kvp In moPropertyAssignments
      ' The anonymous object holds the value expression as a member, so the OrderByDescending
      ' lambda below can read it.
      With New With {.sql = ""}
        Dim oField = FieldMap.FieldLookup(kvp.Key)

        Dim strJoin As String = ""
        Dim oKey = oTable.KeyField
        Dim oOwner = oTable.OwnerField
        'Find Foreign Keys
        If oField.Table IsNot oTable Then
          Dim oJoin = oField.Table.GetPossibleJoin(oTable)
          oKey = FieldMap.FieldLookup(oJoin.Field1)
          oOwner = FieldMap.FieldLookup(oJoin.Owner1)

          If IsNotEmpty(oJoin.Table2Field) Then strJoin = "WHERE " & New clSQLQueryNew.clCondition(oJoin.Table2Field, oTable.TableID).GetSQLEx(enSqlFlags.WithNoLock)
        End If
        .sql = oField.GetSQLEx(enSqlFlags.WithNoLock)

        ' A field expression that spans several tables is sorted by where each table name appears
        ' in it, latest first. Each table joins onto a growing subquery, and the SQL at that point
        ' is stored for that table.
        Dim tbls = DataBlock.GetDataEngine().RetrieveTablesOutOfSQL(.sql)
        If tbls.Count > 1 Then
          Dim sortedTbls = tbls.OrderByDescending(Function (t) InStr(.sql, TableMap(t).SQLTableName, CompareMethod.Text))

          Dim oSubQuery As New clSQLQueryNew(oTable)
          For Each tbl in sortedTbls
            If Not moTables.Contains(tbl) Then moTables.Add(tbl)
            oSubQuery.From.AddTable(TableMap(tbl), JOIN_TYPE.INNER_JOIN)
            moSubTables(tbl) = oSubQuery.GetSQL
          Next
        End If
        ' Style 126 gives the 19-character form yyyy-mm-ddThh:mi:ss, so dates sort and compare as
        ' text in the index.
        If oField.FieldType = enFieldType.enDate OrElse oField.FieldType = enFieldType.enTimeStamp Then .sql = "CONVERT(VARCHAR(19), " & .sql & ", 126)"

        arrSql.Add(String.Format(strFrame, oKey.GetSQLEx(enSqlFlags.WithNoLock), oOwner.GetSQLEx(enSqlFlags.WithNoLock), oField.FieldID, .sql, oKey.Table.SQLTableName, strJoin))
      End With
    Next

    ' When no static filter is set, "(1=1)" keeps the final WHERE valid.
    Dim strFilter As String = ""
    If IsNotEmpty(StaticFilter) Then
      Dim oFilter As New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
      oFilter.AddWhereClausePart(DataBlock, StaticFilter)
      strFilter = "(/* Static Filter */" & oFilter.GetSQLEx(enSqlFlags.WithNoLock) & ")"
    Else
      strFilter = "(1=1)"
    End If

    Dim strView As String = String.Join(vbCrLf & " UNION ALL " & vbCrLf, arrSql.ToArray)

    ' The leading row of empty values fixes the column types of the UNION. The inner join keeps
    ' only values whose id and owner match a row that passes the filter. The query ends in the
    ' WHERE clause so that SQLWhere can append "AND (...)".
    Return String.Format("/*WARNLONGRUN*/ SELECT data.id + '__' + data.owner as id, data.field, data.data FROM
					(
					SELECT id=Convert(nvarchar(100),''), owner=Convert(nvarchar(100),''), field=Convert(nvarchar(6),''), data=Convert(nvarchar(max),'')
					UNION all
					{0}
					) data			
					INNER JOIN {1} WITH (NOLOCK) ON {2} = data.id AND {3} = data.owner
			   WHERE {4}", strView, oTable.SQLTableName, oTable.KeyField.GetSQL, oTable.OwnerField.GetSQL, strFilter)
  End Function

  Friend Function WatchedTables() As IEnumerable(Of String)
    Return moTables
  End Function

  Friend Function WatchedFields() As IEnumerable(Of String)
    Return moPropertyAssignments.Keys
  End Function


  ''' <summary>
  ''' Returns the LastChange of the last item in the last batch. The caller can use it as a resume
  ''' point. It returns Nothing when arrIdx is Nothing, the reader is Nothing, or any exception
  ''' occurs.
  ''' </summary>
  Public Function IndexData(oElasticSearch As clElasticsearch, DataEngine As clDataEngine, oProgress As clProgressCallback, arrIdx As List(Of clSearchEngine.clIndexItem)) As Date?
    If arrIdx Is Nothing Then Return Nothing

    Dim dtFrom As Date  'Time span to get new data from
    If BulkSize Is Nothing Then BulkSize = 1000
    ' Sorting by LastChange in ascending order makes dtFrom, after each batch, the newest change
    ' handled so far.
    arrIdx.Sort(Function (i, j) Date.Compare(i.LastChange, j.LastChange))

    Dim strSql As String = ""

    Try
      ' With 2500 items and a BulkSize of 1000, the ranges are 0 to 999, 1000 to 1999, and 2000 to
      ' 2499, because Min(3000, 2500) - 2000 = 500.
      For i = 0 To arrIdx.Count - 1 Step BulkSize.Value
        Dim arrSection As List(Of clSearchEngine.clIndexItem) = arrIdx.GetRange(i, Math.Min(i + BulkSize.Value, arrIdx.Count) - i)
        ' Ordering by id keeps all fields of one document next to each other, which the grouping
        ' below relies on.
        strSql = mstrSQL & SQLWhere(arrSection) & " Order By id, field"

        Dim arrChanges As New List(Of clSearchEngine.clSearchIndexElement)

        DataEngine.ExecLayer.CommandTimeout = 60
        Using dr = DataEngine.GetDataReaderFromQuery(strSql, True, Nothing, True, True, 30)
          If dr Is Nothing Then Return Nothing 'Errorhandling during GetDataReaderFromQuery

          Dim oCurrentRow As New clSearchEngine.clSearchIndexElement
          Do While dr.Read
            Dim Id As String = dr.GetString(0)
            If String.IsNullOrEmpty(Id) Then Continue Do
            Dim fld As String = dr.GetString(1)
            Dim val As Object = dr.GetValue(2)
            If IsDBNull(val) Then val = Nothing

            ' A new id starts a new element. Pending elements are flushed before the new one is
            ' added, so a document is never sent while it is still being filled.
            If oCurrentRow.id <> Id Then
              oProgress.IncrementQuick(1)
              If arrChanges.Count >= 1000 Then
                oElasticSearch.DeleteDataBulk(Key, arrChanges.ConvertAll(Of String)(Function (e) e.id))
                oElasticSearch.InsertDataBulk(Key, arrChanges) : arrChanges.Clear()
              End If
              'Start new Row
              oCurrentRow = New clSearchEngine.clSearchIndexElement With {.id = Id}
              arrChanges.Add(oCurrentRow)
            End If

            ' Event handlers may replace the value. The result is stored under the attribute
            ' mapped to this field.
            Dim oEvent = New clManipulateSearchIndexContent(Me, fld, val)
            DataChangeEventMgr.eAgenturEvent(DataBlock, clDataChangeEventMgr.enAction.enManipulateSearchIndexContent, oEvent)
            oCurrentRow.Set(moPropertyAssignments(fld), fld, oEvent.Result)
          Loop
        End Using
        ' Final flush for the batch. Deleting before inserting replaces documents instead of
        ' duplicating them.
        oElasticSearch.DeleteDataBulk(key, arrChanges.ConvertAll(Function (e) e.id))
        oElasticSearch.InsertDataBulk(key, arrChanges)
        dtFrom = arrSection.Last.LastChange
      Next I

      Return dtFrom
    Catch ex As Microsoft.Data.SqlClient.SqlException
      'A query plan can not be created due to the query getting too complex.
      If ex.ErrorCode = -2146232060 AndAlso (ex.Message.Contains("could not produce a query plan") OrElse ex.Message.Contains("konnte keinen Abfrageplan erzeugen")) Then
        'Work around: Retry with shorter list...
        BulkSize -= (BulkSize \ 5)
        Save(DataBlock)
      Else
        LogInfo("clSearchindex.Indexdata SqlError", ex.ToString, Nothing)
      End If
      Return Nothing
    Catch ex As Exception
      LogInfo("clSearchindex.Indexdata Error", ex.ToString, Nothing)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns "" when the first item is an index-complete marker, which means no restriction.
  ''' Otherwise it ORs one condition per item.
  ''' </summary>
  Private Function SQLWhere(arrIdx As IEnumerable(Of clRowIdentifier)) As String
    If arrIdx Is Nothing OrElse TypeOf arrIdx(0) Is clSearchEngine.clIndexComplete Then Return ""
    Dim oTable = TableMap.FindTable(Key)

    Dim strSql As New StringBuilder()
    strSql.Append(vbCrLf & "AND ( ")
    strSql.AppendLine(String.Join(") OR (", arrIdx.Select(Function (ri)
                                                            Dim strWhere As String
                                                            If ri.TableID = oTable.TableID Then
                                                              ' An item from the index table is matched directly
                                                              ' on id and owner. Doubling the quotes turns O'Neil
                                                              ' into 'O''Neil'.
                                                              strWhere = "data.id='" & Replace(ri.Key, "'", "''") & "' AND data.owner='" & Replace(ri.Owner, "'", "''") & "'"
                                                            ElseIf Me.moSubTables.ContainsKey(ri.TableID) Then
                                                              Dim oKey = oTable.KeyField
                                                              Dim oOwner = oTable.OwnerField

                                                              ' An item from a table found inside a field
                                                              ' expression reuses that table's stored join
                                                              ' subquery, filtered to the item and correlated to
                                                              ' the current row.
                                                              strWhere = String.Format(" EXISTS ( {0} 

WHERE {1}='{2}' AND {3}='{4}'
AND data.id={5} and data.owner= {6}
																							)",
                                                              Me.moSubTables(ri.TableID),
                                                              ri.Table.KeyField.GetSQL, Replace(ri.Key, "'", "''"), ri.Table.OwnerField.GetSQL, Replace(ri.Owner, "'", "''"), oKey.GetSQLEx(enSqlFlags.WithNoLock), oOwner.GetSQLEx(enSqlFlags.WithNoLock))

                                                            Else
                                                              ' Any other table is linked through its join
                                                              ' columns, with the optional Table2Field condition,
                                                              ' and correlated to the current row.
                                                              Dim oJoin = ri.Table.GetPossibleJoin(oTable)
                                                              Dim oKey = FieldMap.FieldLookup(oJoin.Field1)
                                                              Dim oOwner = FieldMap.FieldLookup(oJoin.Owner1)
                                                              Dim strJoinCriteria As String = ""
                                                              If IsNotEmpty(oJoin.Table2Field) Then strJoinCriteria = "AND " & New clSQLQueryNew.clCondition(oJoin.Table2Field, oTable.TableID).GetSQLEx(enSqlFlags.WithNoLock)
                                                              Dim strJoinKey = oKey.GetSQLEx(enSqlFlags.WithNoLock)
                                                              Dim strJoinOwner = oOwner.GetSQLEx(enSqlFlags.WithNoLock)

                                                              strWhere = String.Format(" EXISTS ( SELECT 1 FROM {0} WITH (NOLOCK) WHERE {1}='{2}' AND {3}='{4}' {5}
																								AND data.id={6} and data.owner= {7}
																							)", ri.Table.SQLTableName, ri.Table.KeyField.GetSQL, Replace(ri.Key, "'", "''"), ri.Table.OwnerField.GetSQL, Replace(ri.Owner, "'", "''"), strJoinCriteria, strJoinKey, strJoinOwner)
                                                            End If
                                                            Return strWhere
                                                          End Function).ToArray))
    strSql.AppendLine(")")
    Return strSql.ToString
  End Function

End Class
