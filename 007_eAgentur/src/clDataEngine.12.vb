' Reads index, constraint and statistics metadata for mapped tables and fields from the SQL Server
' or Postgres system catalogs, and holds helper types used around data access. Field IDs and real
' column names are converted through FieldMap and TableMap, so the metadata methods return field
' IDs rather than raw column names by default. clRowStream builds one SQL statement from query
' levels or a clSQLQueryNew and then reads its rows on a runner thread; consumers must call Start
' before GetNewRow, FirstRow or OnlyOneRow. Option Compare Text makes every = and <> string
' comparison in this file case-insensitive.
Option Compare Text

Imports System.Data.Common
Imports mimevel.common.Exceptions
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports mimevel.apiclient
Imports System.Threading
Imports System.Runtime.CompilerServices

Partial Public Class clDataEngine
    Implements IDisposable

    ''' <summary>
    ''' Returns a map from index name to a sorted list of the fields it covers. These are field IDs
    ''' when bUsesFieldIDs is set, otherwise raw column names. On a database that is neither SQL
    ''' Server nor Postgres, the empty map is returned at once, without the PK entry even when
    ''' bIncludePK is True.
    ''' </summary>
    Public Function GetIndizesFromTable(ByVal strTableID As String, Optional ByVal strFieldID As String = "", Optional ByVal bIncludePK As Boolean = True, Optional ByVal bUsesFieldIDs As Boolean = True) As Dictionary(Of String, ArrayList)
        Dim strSQL As String
        Dim oDict As New Dictionary(Of String, ArrayList)

        If DBLayer.SQLServer() Then
            ' SQL Server variant: joins the legacy catalog views and keeps only indexes whose
            ' status has bit 21 set and bit 23 clear, or whose status is zero. The Num column is
            ' selected but is never read below.
            strSQL = "/*noanalyze*/SELECT  SI.NAME AS KeyName, SC.NAME AS FieldName, SIK.KEYNO AS Num FROM  SYSOBJECTS SO INNER JOIN SYSINDEXES SI ON SO.ID = SI.ID INNER JOIN SYSINDEXKEYS SIK ON SO.ID = SIK.ID AND SI.INDID = SIK.INDID INNER JOIN SYSCOLUMNS SC ON SO.ID = SC.ID AND SIK.COLID = SC.COLID WHERE   SO.NAME = '"
            If bUsesFieldIDs Then
                ' Single quotes are doubled so that a table name containing ' stays inside the SQL
                ' string literal.
                strSQL &= Replace(TableMap(strTableID).SQLTableName, "'", "''")
            Else
                strSQL &= Replace(strTableID, "'", "''")
            End If
            strSQL &= "' AND    (((SI.Status & Power(2, 21)) > 0 AND (SI.Status & Power(2, 23)) = 0) OR (SI.Status=0))"
        ElseIf DBLayer.Postgres() Then
            ' Postgres variant: ilike matches the table name case-insensitively, a.attnum =
            ' ANY(ix.indkey) yields one row per indexed column, and relkind 'r' restricts the
            ' match to ordinary tables.
            strSQL = "/*noanalyze*/select i.relname as KeyName, a.attname as FieldName from pg_class t, pg_class i, pg_index ix, pg_attribute a where t.relname ilike '"
            If bUsesFieldIDs Then
                strSQL &= Replace(TableMap(strTableID).SQLTableName, "'", "''")
            Else
                strSQL &= Replace(strTableID, "'", "''")
            End If
            strSQL &= "' and t.oid = ix.indrelid and i.oid = ix.indexrelid and a.attrelid = t.oid and a.attnum = ANY(ix.indkey) and t.relkind = 'r'"
        Else
            Return oDict
        End If

        Dim oArr(,) As Object
        Dim lRow As Integer
        Dim strIndexName, strField As String

        ' The result is a two-dimensional array of rows by columns: column 0 holds the index name
        ' and column 1 holds the column name.
        oArr = GetListFromQuery(strSQL, False, False, Nothing, True, -1)
        If oArr IsNot Nothing Then
            For lRow = LBound(oArr, 1) To UBound(oArr, 1)
                strIndexName = MakeText(oArr(lRow, 0))
                If bUsesFieldIDs Then
                    ' Maps the real column name back to its field ID. Because of Option Compare
                    ' Text, the comparison with strFieldID below ignores case.
                    strField = FieldMap.FieldIDbyRealName(MakeText(oArr(lRow, 1)))
                Else
                    strField = MakeText(oArr(lRow, 1))
                End If

                ' An empty strFieldID keeps every index. Otherwise only rows for that field are
                ' kept, so each list holds just that field; for an index on (A, B) with strFieldID
                ' B, the result is {IX: [B]}.
                If String.IsNullOrEmpty(strFieldID) OrElse strFieldID = strField Then
                    If Not oDict.ContainsKey(strIndexName) Then
                        oDict.Add(strIndexName, New ArrayList())
                    End If
                    oDict(strIndexName).Add(strField)
                    ' Sorting after every add keeps each list in alphabetical order, not in
                    ' key-column order.
                    oDict(strIndexName).Sort()
                End If
            Next
        End If

        If bIncludePK Then
            ' Dictionary.Add throws if the catalog already returned an index named PK, because the
            ' key would then be a duplicate.
            oDict.Add("PK", New ArrayList())
            ' The PK entry is built from the table ID plus fixed suffixes; for table ID ABC it
            ' holds ABC000 and ABC999.
            oDict("PK").Add(strTableID & "000")
            oDict("PK").Add(strTableID & "999")
        End If

        Return oDict
    End Function

    ''' <summary>
    ''' Returns the names of the constraints that involve the given field ID. An unknown field ID
    ''' yields an empty list without querying the database.
    ''' </summary>
    Public Function GetConstraintsFromField(ByVal strFieldID As String) As List(Of String)
        Dim lstResult As New List(Of String)
        If Not FieldMap.ContainsKey(strFieldID) Then
            Return lstResult
        End If

        Dim oEntry As mdFieldmap.FieldMap.Entry = FieldMap(strFieldID)
        Try
            Dim strSQL As String
            If DBLayer.SQLServer() Then
                ' The SQL Server query filters by table only. Narrowing the rows to the requested
                ' column happens in the loop below, by mapping each column name back to a field
                ' ID.
                strSQL = "/*noanalyze*/SELECT OBJECT_NAME(constid), CO.name FROM  SYSOBJECTS SO INNER JOIN SYSCONSTRAINTS ST ON ST.id = SO.id" & vbCrLf &
                    "INNER JOIN SYSCOLUMNS CO on ST.colid = CO.colid and CO.id = st.id " & vbCrLf &
                    "WHERE SO.NAME = '" & Replace(oEntry.Table.SQLTableName, "'", "''") & "' "
            ElseIf DBLayer.Postgres() Then
                ' The Postgres query filters schema, table and column with ilike. Its UNION branch
                ' adds the table's columns that appear in no constraint, each with a null
                ' constraint name.
                strSQL = "/*noanalyze*/SELECT constraint_name, column_name FROM (" & vbCrLf &
                    "SELECT" & vbCrLf &
                    "    pgc.contype as constraint_type," & vbCrLf &
                    "    pgc.conname as constraint_name," & vbCrLf &
                    "    ccu.table_schema AS table_schema," & vbCrLf &
                    "    kcu.table_name as table_name," & vbCrLf &
                    vbTab & "CASE WHEN (pgc.contype = 'f') THEN kcu.COLUMN_NAME ELSE ccu.COLUMN_NAME END as column_name, " & vbCrLf &
                    "    CASE WHEN (pgc.contype = 'f') THEN ccu.TABLE_NAME ELSE (null) END as reference_table," & vbCrLf &
                    "    CASE WHEN (pgc.contype = 'f') THEN ccu.COLUMN_NAME ELSE (null) END as reference_col," & vbCrLf &
                    "    CASE WHEN (pgc.contype = 'p') THEN 'yes' ELSE 'no' END as auto_inc," & vbCrLf &
                    "    CASE WHEN (pgc.contype = 'p') THEN 'NO' ELSE 'YES' END as is_nullable," & vbCrLf &
                    vbCrLf &
                    "        'integer' as data_type," & vbCrLf &
                    "        '0' as numeric_scale," & vbCrLf &
                    "        '32' as numeric_precision" & vbCrLf &
                    "FROM" & vbCrLf &
                    "    pg_constraint AS pgc" & vbCrLf &
                    "    JOIN pg_namespace nsp ON nsp.oid = pgc.connamespace" & vbCrLf &
                    "    JOIN pg_class cls ON pgc.conrelid = cls.oid" & vbCrLf &
                    "    JOIN information_schema.key_column_usage kcu ON kcu.constraint_name = pgc.conname" & vbCrLf &
                    "    LEFT JOIN information_schema.constraint_column_usage ccu ON pgc.conname = ccu.CONSTRAINT_NAME " & vbCrLf &
                    "    AND nsp.nspname = ccu.CONSTRAINT_SCHEMA" & vbCrLf &
                    " " & vbCrLf &
                    " UNION" & vbCrLf &
                    " " & vbCrLf &
                    "    SELECT  null as constraint_type , null as constraint_name , 'public' as ""table_schema"" ," & vbCrLf &
                    "    table_name , column_name, null as refrence_table , null as refrence_col , 'no' as auto_inc ," & vbCrLf &
                    "    is_nullable , data_type, numeric_scale , numeric_precision" & vbCrLf &
                    "    FROM information_schema.columns cols " & vbCrLf &
                    "    Where 1=1" & vbCrLf &
                    "    AND table_schema = 'public'" & vbCrLf &
                    "    and column_name not in(" & vbCrLf &
                    "        SELECT CASE WHEN (pgc.contype = 'f') THEN kcu.COLUMN_NAME ELSE kcu.COLUMN_NAME END " & vbCrLf &
                    "        FROM" & vbCrLf &
                    "        pg_constraint AS pgc" & vbCrLf &
                    "        JOIN pg_namespace nsp ON nsp.oid = pgc.connamespace" & vbCrLf &
                    "        JOIN pg_class cls ON pgc.conrelid = cls.oid" & vbCrLf &
                    "        JOIN information_schema.key_column_usage kcu ON kcu.constraint_name = pgc.conname" & vbCrLf &
                    "        LEFT JOIN information_schema.constraint_column_usage ccu ON pgc.conname = ccu.CONSTRAINT_NAME " & vbCrLf &
                    "        AND nsp.nspname = ccu.CONSTRAINT_SCHEMA" & vbCrLf &
                    "    ) " & vbCrLf &
                    ")   as foo" & vbCrLf &
                    "where table_schema ilike '" & Replace(DBLayer.DB_SCHEMA, "'", "''") & "' AND table_name ilike '" & Replace(oEntry.Table.SQLTableName, "'", "''") & "'" & vbCrLf &
                    "and column_name ilike '" & Replace(oEntry.RealFieldName, "'", "''") & "'" & vbCrLf &
                    "GROUP BY constraint_name, column_name "
            Else
                Return lstResult
            End If

            ' Only rows whose column maps back to the requested field ID are added. Column 0 is
            ' the constraint name.
            For Each oRow As DataRow In ExecLayer.ExecuteDataTable(strSQL, Nothing, Nothing, True, -1).Rows
                Dim strID As String = FieldMap.FieldIDbyRealName(oRow(1).ToString())
                If IsNotEmpty(strID) AndAlso strID = strFieldID Then
                    lstResult.Add(oRow(0).ToString())
                End If
            Next
        Catch ex As Exception
            ' Any failure while querying or mapping is swallowed. The method then returns whatever
            ' names were collected before the exception.
            SilentlyIgnoreException(ex)
        End Try

        Return lstResult
    End Function

    ''' <summary>
    ''' SQL Server only: lists statistics on the field's column whose names match the LIKE pattern
    ''' _dta_stat_%. The table and column come from the FieldMap entry.
    ''' </summary>
    Public Function GetStatisticsWithReferenceToField(ByVal strTable As String, ByVal strFieldID As String) As List(Of String)
        Dim lstResult As New List(Of String)
        If Not FieldMap.ContainsKey(strFieldID) Then
            Return lstResult
        End If

        Dim oEntry As mdFieldmap.FieldMap.Entry = FieldMap(strFieldID)
        Try
            Dim strSQL As String
            If DBLayer.SQLServer() Then
                strSQL = "/*noanalyze*/SELECT s.name AS statistics_name, c.name AS column_name " & vbCrLf &
                    "FROM sys.stats AS s " & vbCrLf &
                    "INNER JOIN sys.stats_columns AS sc  ON s.object_id = sc.object_id AND s.stats_id = sc.stats_id " & vbCrLf &
                    "INNER JOIN sys.columns AS c ON sc.object_id = c.object_id AND c.column_id = sc.column_id " & vbCrLf &
                    "WHERE s.object_id = OBJECT_ID('" & Replace(oEntry.Table.SQLTableName, "'", "''") & "') AND c.name ='" & Replace(oEntry.RealFieldName, "'", "''") & "' AND s.name LIKE '_dta_stat_%'"
            Else
                ' Every other database type yields an empty list.
                Return lstResult
            End If

            For Each oRow As DataRow In ExecLayer.ExecuteDataTable(strSQL, Nothing, Nothing, True, -1).Rows
                Dim strID As String = FieldMap.FieldIDbyRealName(oRow(1).ToString())
                If IsNotEmpty(strID) AndAlso strID = strFieldID Then
                    lstResult.Add(oRow(0).ToString())
                End If
            Next
        Catch ex As Exception
            ' Query or mapping errors are swallowed, so the caller gets an empty or partial list
            ' instead of an exception.
            SilentlyIgnoreException(ex)
        End Try

        Return lstResult
    End Function

    ''' <summary>
    ''' Describes one database connection: its type, database and server names, connection string
    ''' and a few flags. SystemChar is not assigned by SetWithConnection.
    ''' </summary>
    Structure stuctDBInfo
        Public DBType As enDBType
        Public Database As String
        Public Server As String
        Public ConnectionString As String
        Public SystemChar As Byte
        Public IntegratedSecurity As Boolean
        Public IsLocalCustomerDevDB As Boolean

        ''' <summary>
        ''' Fills the fields from a live connection according to its concrete class. Any other
        ''' connection class throws a MimevelException before any field is changed.
        ''' </summary>
        Public Sub SetWithConnection(ByVal oADOConn As DbConnection)
            If TypeOf oADOConn Is SqlConnection Then
                DBType = enDBType.SQL_SQLSERVER
                Dim oConStringBuilder = New SqlConnectionStringBuilder(oADOConn.ConnectionString)
                ' Integrated security is read from the parsed SQL Server connection string. The
                ' other two connection types always report False.
                IntegratedSecurity = oConStringBuilder.IntegratedSecurity

            ElseIf TypeOf oADOConn Is Npgsql.NpgsqlConnection Then
                DBType = enDBType.SQL_Postgres
                IntegratedSecurity = False
            ElseIf TypeOf oADOConn Is eAgentur.Db.MimevelLiveRemoteDb.MimevelLiveRemoteDbConnection Then
                DBType = enDBType.SQL_MimevelLiveRemoteDb
                IntegratedSecurity = False
            Else
                Throw New MimevelException("Unbekannte Datenbank-Verbindungsklasse")
            End If
            ' Database and Server are copied from the connection's Database and DataSource
            ' properties.
            Database = oADOConn.Database
            Server = oADOConn.DataSource
            ConnectionString = oADOConn.ConnectionString
            ' Assigning Nothing to a Boolean sets it to False.
            IsLocalCustomerDevDB = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Holds a list of clRowData rows plus a Truncated flag and a Timestamp. The constructors and
    ''' AddRow build rows on DummyTable() from arrays, dictionaries or plain IDs.
    ''' </summary>
    Public Class clGetListData
        Public Truncated As Boolean = False
        Public Rows As List(Of clRowData) = New List(Of clRowData)

        Public Timestamp As Integer

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Each element of a one-dimensional array becomes a row with Owner "Dummy", Key set to its
        ''' text, and RawData {key, key}.
        ''' </summary>
        Public Sub New(ByVal oArr() As Object)
            Dim strTemp(1) As String
            If oArr IsNot Nothing Then

                Rows.Clear()

                Dim lRow As Integer
                For lRow = oArr.GetLowerBound(0) To oArr.GetUpperBound(0)
                    Dim oData As New clRowData(DummyTable())
                    oData.Owner = "Dummy"
                    oData.Key = MakeText(oArr(lRow))
                    strTemp(0) = oData.Key
                    strTemp(1) = oData.Key

                    ' Clone is required because strTemp is reused for every row. Without it, all
                    ' rows would share one array and show the last row's values.
                    oData.RawData = strTemp.Clone()
                    Rows.Add(oData)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Column 0 becomes Owner, column 1 becomes Key, and columns 1 and above are shifted into
        ''' RawData. For row (O, K, A, B), RawData is {K, A, B}. strTemp has GetUpperBound(1) slots,
        ''' which equals the column count minus one when the lower bound is 0.
        ''' </summary>
        Public Sub New(ByVal oArr(,) As Object)
            If oArr IsNot Nothing Then
                Dim oData As clRowData

                Dim strTemp(oArr.GetUpperBound(1) - 1) As String

                Rows.Clear()

                Dim lRow, lCol As Integer
                For lRow = oArr.GetLowerBound(0) To oArr.GetUpperBound(0)
                    oData = New clRowData(DummyTable())
                    For lCol = oArr.GetLowerBound(1) To oArr.GetUpperBound(1)
                        If lCol = 0 Then
                            oData.Owner = MakeText(oArr(lRow, lCol))
                        ElseIf lCol = 1 Then
                            oData.Key = MakeText(oArr(lRow, lCol))
                            strTemp(lCol - 1) = MakeText(oArr(lRow, lCol))
                        Else
                            strTemp(lCol - 1) = MakeText(oArr(lRow, lCol))

                            ' When a row has more data columns than Fields entries, the entry at
                            ' index 1 is appended again, one time per extra column.
                            If oData.Fields.Count() < lCol Then
                                oData.Fields.Add(oData.Fields(1))
                            End If
                        End If
                    Next

                    ' Clone gives each row its own copy of the reused strTemp buffer.
                    oData.RawData = strTemp.Clone()
                    Rows.Add(oData)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Wraps rows that already exist; they are added in enumeration order.
        ''' </summary>
        Public Sub New(ByVal oArr As IEnumerable(Of clRowData))
            Rows.AddRange(oArr)
        End Sub

        ''' <summary>
        ''' Each pair becomes a row keyed by the pair's key, with RawData {key, value} and the dummy
        ''' table's default owner.
        ''' </summary>
        Public Sub New(ByVal oCol As Dictionary(Of String, String))
            For Each strKey As KeyValuePair(Of String, String) In oCol
                Rows.Add(New clRowData(New clRowIdentifier(strKey.Key, DummyTable().DefaultOwner, DummyTable()), New String() {strKey.Key, strKey.Value}))
            Next
        End Sub

        ''' <summary>
        ''' Adds a row whose RawData is {ID, display text}.
        ''' </summary>
        Public Sub AddRow(ByVal strID As String, ByVal strDisplayText As String)
            Rows.Add(New clRowData(New clRowIdentifier(strID, DummyTable().DefaultOwner(), DummyTable()), New String() {strID, strDisplayText}))
        End Sub

        ''' <summary>
        ''' Adds a row that shows its ID as its own display text.
        ''' </summary>
        Public Sub AddRow(ByVal strID As String)
            Rows.Add(New clRowData(New clRowIdentifier(strID, DummyTable().DefaultOwner(), DummyTable()), New String() {strID, strID}))
        End Sub
    End Class


    Partial Public Class clRowStream

        ''' <summary>
        ''' The final SQL text, produced by CreateQuery, by clSQLOptimizer, or by
        ''' clSQLQueryNew.GetSQL depending on the constructor.
        ''' </summary>
        Public SQL As String
        Public Levels()() As clQuery.clQueryLevel
        Public Sort As clSQLQueryNew.clSortList
        Public MaxLines As Integer
        Public ReturnOneRowForEveryChild As Boolean
        Public DecodeStrings As Boolean

        Public DataEngine As clDataEngine
        Public Parameters As IEnumerable(Of DbParameter)

        ''' <summary>
        ''' Filled by the runner thread. Consumers take rows from it only inside SyncLock RowQueue
        ''' in GetNewRow.
        ''' </summary>
        Private RowQueue As Queue(Of clRowData) = New Queue(Of clRowData)
        Private Count As Integer = 0
        Private Trace As Boolean = True
        Private Distinct As Boolean = False
        Private ContainsTableIDColumn As Boolean = False
        Public moFirstRow As clRowData
        Private moRunner As Thread

        Public DataAvailable As ManualResetEvent = New ManualResetEvent(False)
        Public DataTruncated As Boolean = False
        ''' <summary>
        ''' When set, WaitForDataAvailable reports this exception through the data engine and then
        ''' rethrows it on the consumer's thread.
        ''' </summary>
        Public FailureException As Exception = Nothing
        Public SqlFlags As enSqlFlags

        ''' <summary>
        ''' SqlFlags is assigned before CreateQuery runs, because CreateQuery reads it.
        ''' </summary>
        Public Sub New(ByVal oDataEngine As clDataEngine, ByVal oLevels()() As clQuery.clQueryLevel, ByVal oFilter As clSQLQueryNew.clFilter, ByVal oSort As clSQLQueryNew.clSortList, ByVal lMaxLines As Integer, ByVal bReturnOneRowForEveryChild As Boolean, ByVal bDecodeStrings As Boolean, ByVal bDistinct As Boolean, ByVal eSqlFlags As enSqlFlags)
            DataEngine = oDataEngine
            Levels = oLevels
            SqlFlags = eSqlFlags
            SQL = CreateQuery(oLevels, oFilter, oSort, lMaxLines, bDistinct)
            Distinct = bDistinct

            Sort = oSort

            MaxLines = lMaxLines
            ReturnOneRowForEveryChild = bReturnOneRowForEveryChild
            DecodeStrings = bDecodeStrings
        End Sub

        ''' <summary>
        ''' When oSQL has no fields, this constructor adds all of the table's fields to the caller's
        ''' own oSQL object, because no copy is made here.
        ''' </summary>
        Public Sub New(
            oDataEngine As clDataEngine,
            oSQL As clSQLQueryNew,
                Optional lMaxLines As Integer = -1,
                Optional bReturnOneRowForEveryChild As Boolean = True,
                Optional bDecodeStrings As Boolean = True,
                Optional bDistinct As Boolean = False,
                Optional eSqlFlags As enSqlFlags = enSqlFlags.None
            )
            DataEngine = oDataEngine
            SqlFlags = eSqlFlags
            If oSQL.Fields.Count = 0 Then
                oSQL.Fields.AddRange(oSQL.From.Table.Fields)
            End If
            ' Builds a single level that holds a single query level, covering the query's table
            ' and fields.
            Levels = {({New clQuery.clQueryLevel() With {
                .Fields = oSQL.Fields,
                .Table = oSQL.From.Table
            }})}
            SQL = CreateQuery(Levels, oSQL.Where, oSQL.Sort, lMaxLines, bDistinct)
            Parameters = oSQL.Parameters

            Sort = oSQL.Sort
            Distinct = bDistinct

            MaxLines = lMaxLines
            ReturnOneRowForEveryChild = bReturnOneRowForEveryChild
            DecodeStrings = bDecodeStrings
        End Sub

        ''' <summary>
        ''' The public constructor always enables tracing.
        ''' </summary>
        Public Sub New(ByVal oDataEngine As clDataEngine, ByVal oSQL As clSQLQueryNew)
            Me.New(oDataEngine, oSQL, True)
        End Sub

        ''' <summary>
        ''' Works on a deep clone, so inserting the key columns below does not change the caller's
        ''' query.
        ''' </summary>
        Friend Sub New(ByVal oDataEngine As clDataEngine, ByVal oSQL As clSQLQueryNew, ByVal bTrace As Boolean)
            DataEngine = oDataEngine
            oSQL = oSQL.CloneDeep()
            If oSQL.Fields.Count = 0 Then
                oSQL.Fields.AddRange(If(IsDebugFlagTrue("Disable_#84313", False), oSQL.From.Table.Fields, oSQL.From.Table.NormalFields()))
            End If
            ' Levels takes a copy of the field list before the key columns are inserted, so it
            ' describes only the data fields.
            Levels = {({New clQuery.clQueryLevel() With {.Fields = New clSQLQueryNew.clFieldList(oSQL.Fields), .Table = oSQL.From.Table}})}
            ' The column layout becomes: key in 0, owner in 1, a constant with the table ID
            ' aliased TableID in 2 (for table ABC, the literal 'ABC'), and Key2 in 3 when the
            ' table has one. The data fields follow these columns.
            oSQL.Fields.Insert(0, oSQL.From.Table.KeyField)
            oSQL.Fields.Insert(1, oSQL.From.Table.OwnerField)
            oSQL.Fields.Insert(2, New clSQLQueryNew.clConstantField("'" & oSQL.From.Table.TableID & "'", "TableID"))
            ContainsTableIDColumn = True
            If oSQL.From.Table.ContainsKey2Column Then
                oSQL.Fields.Insert(3, oSQL.From.Table.Key2Field)
            End If
            SQL = oSQL.GetSQL()
            SqlFlags = oSQL.SqlFlags
            Parameters = oSQL.Parameters
            Distinct = oSQL.Distinct
            Sort = oSQL.Sort

            ' Unlike the other constructors, these settings are fixed here rather than passed in.
            MaxLines = -1
            ReturnOneRowForEveryChild = True
            DecodeStrings = True
            Trace = bTrace
        End Sub

        ''' <summary>
        ''' Public entry point that always traces.
        ''' </summary>
        Public Shared Function RowFactory(Of T)(ByVal Datablock As clDataBlock, ByVal oSQL As clSQLQueryNew, ByVal oFactory As FactoryDelegate(Of T)) As List(Of T)
            Return RowFactory(Of T)(Datablock, oSQL, oFactory, True)
        End Function

        ''' <summary>
        ''' Start must run before GetNewRow, because GetNewRow reads moRunner.IsAlive and would fail
        ''' on a thread that was never created. The factory is called once per row, in the order the
        ''' rows are read.
        ''' </summary>
        Friend Shared Function RowFactory(Of T)(ByVal Datablock As clDataBlock, ByVal oSQL As clSQLQueryNew, ByVal oFactory As FactoryDelegate(Of T), ByVal bTrace As Boolean) As List(Of T)
            Dim lstResult As New List(Of T)
            Dim oRowStream As New clRowStream(Datablock.GetDataEngine(), oSQL, bTrace)
            oRowStream.Start()
            Dim oRow As clRowData = Nothing
            While oRowStream.GetNewRow(oRow)
                lstResult.Add(oFactory(Datablock, oRow))
            End While
            Return lstResult
        End Function

        ''' <summary>
        ''' Left-joins the table of every non-empty level into one statement and collects the
        ''' columns for each level. Filter and sort replace the defaults only when they are given.
        ''' </summary>
        Private Function CreateQuery(ByVal oLevels()() As clQuery.clQueryLevel, ByVal oFilter As clSQLQueryNew.clFilter, ByVal oSort As clSQLQueryNew.clSortList, ByVal lMaxLines As Integer, ByVal bDistinct As Boolean) As String
            Dim oSQL As New clSQLQueryNew(enSqlFlags.WithNoLock)
            oSQL.SqlFlags = SqlFlags
            oSQL.UseDiacriticTolerantSearching = Settings.DBProps.DiacriticTolerantSearching.Value
            ' A limit of -1 passes through unchanged. Any other limit asks for one extra row, so
            ' 100 becomes MaxRecords 101.
            If lMaxLines = -1 Then
                oSQL.MaxRecords = lMaxLines
            Else
                oSQL.MaxRecords = lMaxLines + 1
            End If
            oSQL.Distinct = bDistinct
            oSQL.SqlFlags = enSqlFlags.WithNoLock

            For Each oLevel In oLevels
                For Each oQueryLevel In oLevel
                    If oQueryLevel IsNot Nothing AndAlso oQueryLevel.Table IsNot Nothing Then
                        ' A link join first adds the other table of the link. If the level's table
                        ' is Table1, Table2 is added; otherwise Table1 is added.
                        If oQueryLevel.LinkJoin IsNot Nothing Then
                            Dim strTable2 As String
                            If oQueryLevel.Table.TableID = oQueryLevel.LinkJoin.Table1 Then
                                strTable2 = oQueryLevel.LinkJoin.Table2
                            Else
                                strTable2 = oQueryLevel.LinkJoin.Table1
                            End If

                            oSQL.From.AddTable(mdGlobals.TableMap(strTable2), JOIN_TYPE.LEFT_JOIN, oQueryLevel.LinkJoin)
                        End If

                        If oQueryLevel.Join Is Nothing Then
                            oSQL.From.AddTable(oQueryLevel.Table, JOIN_TYPE.LEFT_JOIN)
                        Else
                            oSQL.From.AddTable(oQueryLevel.Table, JOIN_TYPE.LEFT_JOIN, oQueryLevel.Join)
                        End If

                        ' This must run after AddTable, because it appends to the join filter
                        ' registered under this level's table ID.
                        If oQueryLevel.AdditionalJoinCondition IsNot Nothing AndAlso oQueryLevel.AdditionalJoinCondition.Parts.Count() > 0 Then
                            oSQL.From.Joins(oQueryLevel.Table.TableID).JoinFilter.Parts.AddRange(oQueryLevel.AdditionalJoinCondition.Parts)
                        End If

                        ' Without DISTINCT, each level contributes key, owner, TableID and an
                        ' optional Key2 before its own fields. With DISTINCT, it contributes only
                        ' its first and second fields, or the first one twice if it has only one,
                        ' since unique keys would make every row distinct.
                        If Not bDistinct Then
                            oSQL.Fields.Add(oQueryLevel.Table.KeyField)
                            oSQL.Fields.Add(oQueryLevel.Table.OwnerField)
                            oSQL.Fields.Add(New clSQLQueryNew.clConstantField("'" & oQueryLevel.Table.TableID & "'", "TableID"))
                            If oQueryLevel.Table.ContainsKey2Column Then
                                oSQL.Fields.Add(oQueryLevel.Table.Key2Field)
                            End If
                        Else
                            oSQL.Fields.Add(oQueryLevel.Fields(0))
                            oSQL.Fields.Add(oQueryLevel.Fields(If(oQueryLevel.Fields.Count > 1, 1, 0)))
                        End If
                        ' The level's own fields are appended after its leading columns.
                        oQueryLevel.Fields.CopyTo(oSQL.Fields)
                    End If
                Next
            Next

            If oFilter IsNot Nothing Then
                oSQL.Where = oFilter
            End If

            If oSort IsNot Nothing Then
                oSQL.Sort = oSort
            End If

            Return clSQLOptimizer.Optimize(oSQL)
        End Function

        ''' <summary>
        ''' Blocks until data arrives, then polls every millisecond while the queue is empty and the
        ''' runner is still alive. It returns False only when the queue is empty and the runner has
        ''' finished.
        ''' </summary>
        Public Function GetNewRow(ByRef oRow As clRowData) As Boolean
            WaitForDataAvailable()
            While RowQueue.Count = 0 AndAlso moRunner.IsAlive
                Thread.Sleep(1)
            End While

            SyncLock RowQueue
                If RowQueue.Count = 0 Then
                    Return False
                Else
                    oRow = RowQueue.Dequeue()
                    Return True
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Waits in 10 ms slices until DataAvailable is set or the runner thread ends. A recorded
        ''' runner failure is then passed to CheckAndShowTimeoutException, with this location and
        ''' the SQL, before it is rethrown.
        ''' </summary>
        Public Sub WaitForDataAvailable()
            While Not DataAvailable.WaitWithEvents(10) AndAlso moRunner.IsAlive
                ' loop
            End While
            If FailureException IsNot Nothing Then
                DataEngine.CheckAndShowTimeoutException(FailureException, NameOf(clRowStream) & "." & NameOf(WaitForDataAvailable), SQL)
                Throw FailureException
            End If
        End Sub

        ''' <summary>
        ''' Count is read once data is available. If the runner is still reading rows, it reflects
        ''' only the rows counted so far.
        ''' </summary>
        Public Function OnlyOneRow() As Boolean
            WaitForDataAvailable()
            Return Count = 1
        End Function

        ''' <summary>
        ''' Waits for data first, so the caller sees moFirstRow as the runner thread has set it.
        ''' </summary>
        Public Function FirstRow() As clRowData
            WaitForDataAvailable()
            Return moFirstRow
        End Function

        ''' <summary>
        ''' Only the first call creates and starts the runner, so later calls do nothing. The
        ''' connection is taken here and handed to the runner with TransferToThread before the Using
        ''' block ends.
        ''' </summary>
        Public Sub Start()
            If moRunner Is Nothing Then
                Using oConnManager As clDBConnManager = DataEngine.ExecLayer.BeginUseConnection()
                    ' The runner thread reads the rows with FetchData and hands them to consumers only
                    ' through RowQueue, moFirstRow, Count and DataAvailable.
                    moRunner = New Thread(Sub() FetchData(New clExecLayer.clLockedResource(oConnManager)))

                    moRunner.Start()
                    oConnManager.TransferToThread(moRunner)
                End Using
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Passes bIncludePK = False so the synthetic PK entry is never dropped. Every other index
    ''' found for the table is dropped within the given transaction.
    ''' </summary>
    Protected Sub DropAllIndizes(ByVal oAlterTableTransaction As clAlterTablesTransaction, ByVal strTableID As String)
        Dim oDict = GetIndizesFromTable(strTableID, "", False, True)

        For Each strIndexName In oDict.Keys
            _DropIndex(oAlterTableTransaction, strTableID, MakeText(strIndexName))
        Next
    End Sub

    ''' <summary>
    ''' startet eine ADO-Transaction und stellt sicher, dass bei allen Aufrufen, die die Strukturen betreffen,
    ''' die Tabellen neu ausgeschriebenw erden.
    ''' Rufen sie in denen gewünschten Funktionen
    ''' Return BeginAlterTables(strTableName).CommitTransaction()
    ''' </summary>
    Public Function BeginAlterTables() As clAlterTablesTransaction
        ' One transaction object per engine is created lazily and reused. Every call moves it into
        ' the InsideAlterTables state.
        If moAlterTableNotificationTransaction Is Nothing Then
            moAlterTableNotificationTransaction = New clAlterTablesTransaction(Me)
        End If
        moAlterTableNotificationTransaction.EnterState(clAlterTablesTransaction.enState.InsideAlterTables)
        Return moAlterTableNotificationTransaction
    End Function


    ''' <summary>
    ''' oDataBlock is used only when the shared transaction is first created. On later calls the
    ''' existing object is reused and oDataBlock is ignored.
    ''' </summary>
    Public Function BeginAlterTable(strTableName As String, Optional oDataBlock As clDataBlock = Nothing) As clAlterTablesTransaction
        If moAlterTableNotificationTransaction Is Nothing Then
            If oDataBlock IsNot Nothing Then
                moAlterTableNotificationTransaction = New clAlterTablesTransaction(oDataBlock)
            Else
                moAlterTableNotificationTransaction = New clAlterTablesTransaction(Me)
            End If
        End If
        moAlterTableNotificationTransaction.BeginAlterTable(strTableName, False)
        Return moAlterTableNotificationTransaction
    End Function

    ''' <summary>
    ''' Gibt einen "set showplan_xml on"-Konform zurück 
    ''' </summary>
    Public Function GetEstimatedExecutionPlan(strSql As String, Optional oParameters As IEnumerable(Of SqlParameter) = Nothing) As String
        'SET SHOWPLAN_XML ON
        ExecLayer.Execute("set showplan_xml on", True, -1, True)
        ' While SHOWPLAN_XML is on, SQL Server returns the XML plan instead of running the
        ' statement. The first column of the first row is returned, and a missing row throws.
        Try
            Using oReader = ExecLayer.ExecuteDataReader(strSql, oParameters, Nothing, True, False, -1, CommandBehavior.SequentialAccess)
                If oReader.Read() Then
                    Return oReader(0).ToString()
                Else
                    Throw New MimevelException("no results")
                End If


            End Using
        Finally
            ' The Finally block switches the setting off even when reading fails, so later
            ' statements in the session run normally again.
            ExecLayer.Execute("set showplan_xml off", True, -1, True)
        End Try

    End Function

    ''' <summary>
    ''' Disposes the execution layer and swallows any error. If ExecLayer.Dispose throws,
    ''' GC.SuppressFinalize is skipped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ExecLayer.Dispose()
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try

    End Sub

End Class
