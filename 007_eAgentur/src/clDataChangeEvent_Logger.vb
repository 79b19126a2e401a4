' Records row changes as XML log entries, either buffered per transaction or inserted directly
' into the log table. Run receives each change event with its session and works out the action and
' the old and new field XML from the statement type. It filters out unwanted cases and hands the
' result to LogEvent. The DataBlock overload of LogEvent appends a row to the transaction's
' LogEntries table when bulk logging is on, and otherwise falls through to the ExecLayer overload,
' which issues a single INSERT. LogBulk writes the buffered rows with SqlBulkCopy; Run triggers it
' once the buffer passes LogCacheSize, and the buffer's columns come from the layout cached by
' GetEmptyLogEntryDataTable.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports mimevel.common.Exceptions

Public Class clDataChangeEvent_Logger
    Inherits clDataChangeEventMgr.clMessage

    'Cache maximum size (rows of log data)
    Public Const LogCacheSize As Integer = 1000

    ''' <summary>
    ''' Shared by the whole process; when False, Run returns before reading the session, so no
    ''' change is logged at all.
    ''' </summary>
    Private Shared mbEnabled As Boolean = True

    ''' <summary>
    ''' Column layout of the log table, read from the database once and then reused;
    ''' GetEmptyLogEntryDataTable only ever hands out clones of it.
    ''' </summary>
    Private Shared gmdtLogDataTable As DataTable = Nothing

    Public Shared Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' Every assignment is written to the application log before the flag changes,
            ' including one that sets the value it already has.
            mdLogger.LogInfo(NameOf(clDataChangeEvent_Logger), $"turned {If(Value, "on", "off")}", Nothing)
            mbEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs for each change event and always returns Nothing. Any exception inside the Try is
    ''' written to the application log and swallowed, so a logging failure never aborts the data
    ''' change that triggered it.
    ''' </summary>
    Public Overrides Function Run(DataBlock As clDataBlock, lType As clDataChangeEventMgr.enChangeEventMessageType,
        oSession As clDataChangeEventMgr.clSession) As Object

        If Not Enabled Then Return Nothing

        With oSession
            Dim oSQL = .SQL
            Dim oDiffRow = .DiffRow
            Dim oRowNew = .RowNew
            Dim oRowOld = .RowOld
            Dim strUser = .User

            Try
                Dim oDiff As clRowData
                Dim oLocalRow As clRowData
                Dim lAction As clDataChangeEventMgr.enChangeEventMessageType
                Dim oIdentifier As clRowIdentifier

                ' Picks, per statement type, the identifier to log, oDiff (later the old XML) and
                ' oLocalRow (later the new XML). An insert has only new data; an update logs the
                ' DiffRow as new and the Diff of new against old as old; a delete logs the whole
                ' old row as old.
                Select Case oSQL.StatementType
                    Case clSQLQuery.STATEMENT_TYPE.TYPE_INSERT
                        oIdentifier = oRowNew.Identifier
                        oDiff = Nothing
                        oLocalRow = oRowNew
                        lAction = clDataChangeEventMgr.enChangeEventMessageType.AddNew
                    Case clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE
                        oIdentifier = oDiffRow.Identifier
                        oDiff = oRowNew.Diff(oRowOld, False, False)
                        oLocalRow = oDiffRow
                        lAction = clDataChangeEventMgr.enChangeEventMessageType.Update

                        ' When the key of the diff differs from the key of the changed row, the
                        ' update moved the row to another key and is logged as ChangeID instead of
                        ' Update.
                        If oDiff.Key <> oLocalRow.Key Then lAction = clDataChangeEventMgr.enChangeEventMessageType.ChangeID
                    Case clSQLQuery.STATEMENT_TYPE.TYPE_DELETE
                        oIdentifier = oRowOld.Identifier
                        oDiff = oRowOld
                        oLocalRow = Nothing
                        lAction = clDataChangeEventMgr.enChangeEventMessageType.Delete

                        'Changing UniqueID by UPDATE
                        If oDiffRow IsNot Nothing Then
                            ' A delete that carries a DiffRow whose new key differs from the old
                            ' one is logged with action value 48, and both sides are replaced by
                            ' diffs between the old and new rows, so only the differing fields
                            ' appear.
                            If oDiff.Key <> oRowNew.Key Then
                                lAction = CType(48, clDataChangeEventMgr.enChangeEventMessageType)
                                oDiff = oRowNew.Diff(oRowOld, False, False)
                                oLocalRow = oRowOld.Diff(oRowNew, False, False)
                            End If
                        End If
                    Case Else
                        ' Statements other than insert, update and delete are not logged.
                        Return Nothing
                End Select

                ' For tables set to enNoInserts, inserts are skipped, and so are updates of rows
                ' whose WasNewRow flag is set.
                Select Case oIdentifier.Table.LogType
                    Case mdFieldmap.enLogType.enNoInserts
                        If oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT Then
                            Return Nothing
                        ElseIf oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_UPDATE AndAlso oRowNew.WasNewRow Then
                            Return Nothing
                        End If
                End Select

                ' Both strings stay empty when the matching row is missing or has no fields left
                ' after stripping; dReplicationDate keeps its default value, which LogEvent treats
                ' as no date.
                Dim strDataNew = ""
                Dim strDataOld = ""
                Dim dReplicationDate As DateTime

                ' Bookkeeping fields are stripped before serialising, so a row whose only fields
                ' were those yields no XML.
                If oLocalRow IsNot Nothing Then
                    'ConfigHashes entfernen
                    RemoveConfigHashFieldsFromLogging(oLocalRow)
                    If oLocalRow.Fields.Count > 0 Then
                        strDataNew = oLocalRow.ToXML(True, False, False, False, False, False, Nothing, True, False)
                    End If
                End If
                If oDiff IsNot Nothing Then
                    RemoveConfigHashFieldsFromLogging(oDiff)
                    If oDiff.Fields.Count > 0 Then
                        strDataOld = oDiff.ToXML(True, False, False, False, False, False, Nothing, True, False)
                    End If
                    ' The replication date comes from the old side only; for inserts oDiff is
                    ' Nothing and no date is logged.
                    dReplicationDate = oDiff.ReplicationDate
                End If

                ' When both sides are empty after stripping, the jump skips LogEvent and the bulk
                ' check and leaves the With block through its end.
                If IsEmpty(strDataOld) AndAlso IsEmpty(strDataNew) Then
                    GoTo TheEnd
                End If

                ' Table "91" changes are skipped when field "91001" contains "<version " on both
                ' the new and the old side.
                If oIdentifier.TableID = "91" AndAlso
                IsNotEmpty(strDataNew) AndAlso oLocalRow.ContainsField("91001") AndAlso
                oLocalRow.FieldData("91001", Nothing).ValueString.Contains("<version ") AndAlso
                IsNotEmpty(strDataOld) AndAlso
                oDiff.ContainsField("91001") AndAlso
                oDiff.FieldData("91001", Nothing).ValueString.Contains("<version ") Then

                    GoTo TheEnd
                End If

                'WVID
                If .SaveSession IsNot Nothing AndAlso .SaveSession.TargetCase IsNot Nothing AndAlso IsEmpty(.WVID) Then
                    ' The work id is created at most once per session: it is stored back on the
                    ' session, so later events of the same session find .WVID filled and reuse it.
                    ' Only sessions with a SaveSession and a TargetCase get one; otherwise
                    ' LogEvent receives whatever the session holds.
                    .WVID = .SaveSession.TargetCase.AddWork(Nothing, DataBlock)
                End If

                LogEvent(DataBlock, oIdentifier, lAction, strUser, strDataOld, strDataNew, dReplicationDate, .WVID)

                ' With LogCacheSize 1000, the flush happens as the 1001st buffered row is added,
                ' which bounds the in-memory table during long transactions.
                If DataBlock.CurrentTransactionInfo IsNot Nothing AndAlso DirectCast(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).BulkLog AndAlso DirectCast(DataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).LogEntries.Rows.Count > LogCacheSize Then
                    LogBulk(DataBlock)
                End If
            Catch ex As Exception
                mdLogger.LogException("Error while logging data change", ex)
            End Try
TheEnd:
        End With

        Return Nothing

    End Function

    ''' <summary>
    ''' Config hash and path are removed only when the table has both columns. The modified stamp
    ''' and its user field are removed only when ContainsOnly holds for the modified field;
    ''' otherwise they stay in the XML.
    ''' </summary>
    Private Sub RemoveConfigHashFieldsFromLogging(oRow As clRowData)
        'ConfigHash
        If oRow.Table.ContainsConfigHashColumn AndAlso oRow.Table.ContainsConfigPathColumn Then
            oRow.RemoveField(oRow.Table.ConfigHashField)
            oRow.RemoveField(oRow.Table.ConfigPathField)
        End If

        'Modified
        If oRow.Table.ContainsModifiedColumns AndAlso oRow.Fields.ContainsOnly(oRow.Table.ModifiedField) Then
            oRow.RemoveField(oRow.Table.ModifiedField)
            oRow.RemoveField(oRow.Table.ModifiedUserField)
        End If
    End Sub

    ''' <summary>
    ''' Generic log functionality. It transforms the log entry big/small into a full log entry format XML
    ''' </summary>
    Public Shared Sub LogEvent(
        oDataBlock As clDataBlock,
        oIdentifier As clRowIdentifier,
        lAction As clDataChangeEventMgr.enChangeEventMessageType,
        strUser As String,
        strDataOld As String,
        strDataNew As String,
        dReplicationDate As DateTime,
        strWVID As String
    )
        ' A missing user falls back to the logged-in global user, and to "UNKNOWN" when there is
        ' none.
        If strUser Is Nothing Then strUser = If(mdGlobals.User Is Nothing, "UNKNOWN", mdGlobals.User.UserID)

        Dim oSimpleTX = TryCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo)
        ' TryCast yields Nothing when there is no transaction info or it is of another type; the
        ' null-conditional then gives Nothing, which If treats as False, so such calls go to the
        ' direct insert.
        If oSimpleTX?.BulkLog Then
            ' The buffer is created on the first buffered entry, as an empty clone of the cached
            ' log table layout.
            If oSimpleTX.LogEntries Is Nothing Then oSimpleTX.LogEntries = GetEmptyLogEntryDataTable(oDataBlock.ExecLayer)

            Dim oReplicationDate As Object = Nothing
            ' A DateTime compared with Nothing tests for its default value, so an unset
            ' replication date leaves the column DBNull.
            If dReplicationDate <> Nothing Then oReplicationDate = dReplicationDate

            Dim oRow = DirectCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).LogEntries.NewRow

            If oIdentifier IsNot Nothing Then
                oRow("LO_TableID") = oIdentifier.TableID
                oRow("LO_UniqueID") = oIdentifier.Key
            End If

            ' Only Nothing leaves a column DBNull here; empty strings are stored as empty strings.
            If strDataOld IsNot Nothing Then oRow("LO_DataOld") = strDataOld
            If strDataNew IsNot Nothing Then oRow("LO_DataNew") = strDataNew
            oRow("LO_Action") = MakeInt(lAction)
            If strWVID IsNot Nothing Then oRow("LO_WVID") = strWVID
            oRow("LO_Changed") = True
            If oReplicationDate IsNot Nothing Then oRow("LO_ReplicationDate") = oReplicationDate
            oRow("LO_Created") = Now
            oRow("LO_CreatedBy") = strUser
            oRow("LO_Owner") = If(oIdentifier Is Nothing, xtbl.KU.Table.DefaultOwner(), oIdentifier.Owner)

            ' The row is only buffered; it reaches the database when LogBulk runs.
            oSimpleTX.LogEntries.Rows.Add(oRow)
        Else
            ' Without bulk logging the entry is written immediately through the other overload,
            ' with the same arguments.
            LogEvent(oDataBlock.ExecLayer, oIdentifier, lAction, strUser, strDataOld, strDataNew, dReplicationDate, strWVID)
        End If
    End Sub

    ''' <summary>
    ''' Writes one entry with a single parameterised INSERT and no buffering. LO_Changed is always
    ''' 1, and the log id column is not listed, so the database supplies it.
    ''' </summary>
    Public Shared Sub LogEvent(
        oExecLayer As clExecLayer,
        oIdentifier As clRowIdentifier,
        lAction As clDataChangeEventMgr.enChangeEventMessageType,
        strUser As String,
        strDataOld As String,
        strDataNew As String,
        dReplicationDate As DateTime,
        strWVID As String
    )
        ' Direktes Einfügen in die Datenbank.
        Dim lParams As New List(Of DbParameter)

        lParams.Add(DBLayer.NewParameter("Action", MakeInt(lAction)))
        lParams.Add(DBLayer.NewParameter("Created", Date.Now))
        If strUser Is Nothing Then strUser = If(mdGlobals.User Is Nothing, "UNKNOWN", mdGlobals.User.UserID)
        lParams.Add(DBLayer.NewParameter("CreatedBy", strUser))
        lParams.Add(DBLayer.NewParameter("Deleted", lAction = clDataChangeEventMgr.enChangeEventMessageType.Delete))
        ' Without an identifier, table and key are NULL and the owner is the default owner from
        ' xtbl.KU, as in the bulk path.
        If oIdentifier Is Nothing Then
            lParams.Add(DBLayer.NewParameter("TableID", DBNull.Value))
            lParams.Add(DBLayer.NewParameter("UniqueID", DBNull.Value))
            lParams.Add(DBLayer.NewParameter("Owner", xtbl.KU.Table.DefaultOwner()))
        Else
            lParams.Add(DBLayer.NewParameter("TableID", oIdentifier.Table.TableID))
            lParams.Add(DBLayer.NewParameter("UniqueID", oIdentifier.Key))
            lParams.Add(DBLayer.NewParameter("Owner", mdToolsPrivate.Trim(oIdentifier.Owner)))
        End If

        ' Here empty strings as well as Nothing become NULL, and a default DateTime becomes a NULL
        ' replication date.
        If String.IsNullOrEmpty(strDataNew) Then lParams.Add(DBLayer.NewParameter("DataNew", DBNull.Value)) Else lParams.Add(DBLayer.NewParameter("DataNew", strDataNew))
        If String.IsNullOrEmpty(strDataOld) Then lParams.Add(DBLayer.NewParameter("DataOld", DBNull.Value)) Else lParams.Add(DBLayer.NewParameter("DataOld", strDataOld))
        If dReplicationDate = Nothing Then lParams.Add(DBLayer.NewParameter("ReplicationDate", DBNull.Value)) Else lParams.Add(DBLayer.NewParameter("ReplicationDate", dReplicationDate))
        If String.IsNullOrEmpty(strWVID) Then lParams.Add(DBLayer.NewParameter("WVID", DBNull.Value)) Else lParams.Add(DBLayer.NewParameter("WVID", strWVID))

        Dim strSQL = "INSERT INTO config_LO_Log ( LO_TableID, LO_UniqueID, LO_Owner, LO_DataOld, LO_DataNew, LO_Action, LO_WVID,    LO_Changed, LO_Created, LO_CreatedBy, LO_ReplicationDate ) " &
                                " VALUES                                          ( @TableID,   @UniqueID,   @Owner,   @DataOld,   @DataNew,   @Action,   @WVID,      1,          @Created,   @CreatedBy,   @ReplicationDate   )"
        Dim lRowCount As Integer = 0
        oExecLayer.ExecuteWithParametersNoTrace(strSQL, lParams, True, lRowCount)
    End Sub

    ''' <summary>
    ''' Flushes the dataTable log entry data directly into the database. NOT THREADSAFE!
    ''' </summary>
    ''' <param name="oDataBlock"></param>
    Friend Shared Sub LogBulk(oDataBlock As clDataBlock)
        ' Returns silently when there is no data block, no transaction info or bulk logging is
        ' off, so it can be called unconditionally.
        If oDataBlock Is Nothing OrElse oDataBlock.CurrentTransactionInfo Is Nothing OrElse Not DirectCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).BulkLog Then
            ' Bulklog ist abgeschaltet.
            Exit Sub
        End If
        Dim oLogEntries = DirectCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).LogEntries
        If oLogEntries Is Nothing OrElse oLogEntries.Rows.Count = 0 Then
            'Nichts drin, nichts raus.
            Exit Sub
        End If

        Try
            With oDataBlock.ExecLayer
                Dim strDestinationTable = xtbl.LO.Table.SQLTableName
                ' The connection is locked and waited idle so that no other command uses it during
                ' the copy. The copy joins the running transaction when there is one, so it
                ' commits or rolls back together with the logged changes.
                SyncLock .Connection
                    .WaitForIdle()

                    ' KeepNulls writes DBNull values as NULL instead of applying the destination's
                    ' column defaults.
                    Dim oBulkCopy As New SqlBulkCopy(DirectCast(.Connection, SqlConnection), SqlBulkCopyOptions.KeepIdentity Or SqlBulkCopyOptions.KeepNulls, If(.TransactionRunning(), DirectCast(.CurrentTransaction, SqlTransaction), Nothing))
                    oBulkCopy.DestinationTableName = strDestinationTable
                    oBulkCopy.BulkCopyTimeout = .CommandTimeout
                    Dim oRows As New List(Of DataRow)
                    ' Each buffer column is mapped by ordinal to the destination column of the
                    ' same name; the names match because the buffer's layout was read from the
                    ' destination table.
                    For i = 0 To oLogEntries.Columns.Count - 1
                        oBulkCopy.ColumnMappings.Add(i, oLogEntries.Columns(i).ColumnName)
                    Next
                    For Each oRow As DataRow In oLogEntries.Rows
                        oRows.Add(oRow)
                    Next
                    oBulkCopy.WriteToServer(oRows.ToArray)
                    oRows.Clear()
                End SyncLock
                Try
                    ' Config hash changes collected on the transaction are applied after the write
                    ' and outside the lock; their failures are only logged.
                    clDataChangeEvent_ConfigHash.UpateConfigHashesBulk(oDataBlock, DirectCast(oDataBlock.CurrentTransactionInfo, clDataEngine.clSimpleTransactionInfo).ConfigRowSetChanges)
                Catch ex As Exception
                    'This is 'BestEffort', LogEvent is not save critical.
                    mdLogger.LogException("Logger: ConfigHash: Flush", ex)
                End Try
            End With
        Catch ex As Exception
            ' Failures of the write itself are logged and rethrown to the caller.
            mdLogger.LogException("Logger: Flush", ex)
            Throw
        Finally
            ' The buffer is emptied whether or not the write succeeded, so entries from a failed
            ' flush are not written again.
            oLogEntries.Rows.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' GetEmptyLogEntryDatatable: Dynamically determines Table Identifier. Creates custom destinationTable for bulklog insert cache.
    ''' </summary>
    ''' <param name="oDataEngine"></param>
    ''' <returns></returns>
    Friend Shared Function GetEmptyLogEntryDataTable(oDataEngine As clExecLayer) As DataTable
        ' The layout is queried on the first call and cached in gmdtLogDataTable for later calls.
        If gmdtLogDataTable Is Nothing Then
            Dim oTable = New DataTable
            ' Queries the column names and types of the log table through the DB layer's format
            ' string, leaving out the id column; on Postgres the table and column names are
            ' compared in lower case.
            Dim strSQLTableStructuredef = String.Format(DBLayer.SQL_TABLECOLUMNS_STRINGFORMAT, DBLayer.DB_SCHEMA, If(DBLayer.Postgres(), xtbl.LO.Table.SQLTableName.ToLower(), xtbl.LO.Table.SQLTableName)) & " AND " & If(DBLayer.Postgres(), "column_name != 'lo_id'", "COLUMN_NAME != 'LO_ID'")
            Using oDataReader = oDataEngine.ExecuteDataReader(strSQLTableStructuredef, Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
                While oDataReader.Read
                    Dim oColName As String = oDataReader.GetString(0)
                    Dim oColType As String = oDataReader.GetString(1)
                    Dim oColDotNetType As Type
                    ' Database type names are mapped to .NET column types: SQL Server bit becomes
                    ' Int32, while Postgres boolean becomes Boolean. Unexpected types trip
                    ' DebugAssert and fall back to String.
                    If DBLayer.SQLServer() OrElse DBLayer.MimevelLiveRemoteDb() Then
                        Select Case oColType
                            Case "nvarchar"
                                oColDotNetType = GetType(String)
                            Case "int"
                                oColDotNetType = GetType(Int32)
                            Case "bit"
                                oColDotNetType = GetType(Int32)
                            Case "datetime"
                                oColDotNetType = GetType(DateTime)
                            Case Else
                                DebugAssert(False, "clDataChangeEventLogger:  Unexpected column type " & oColType)
                                oColDotNetType = GetType(String)
                        End Select
                    ElseIf DBLayer.Postgres() Then
                        Select Case oColType
                            Case "character varying", "text"
                                oColDotNetType = GetType(String)
                            Case "integer"
                                oColDotNetType = GetType(Int32)
                            Case "boolean"
                                oColDotNetType = GetType(Boolean)
                            Case "timestamp without time zone"
                                oColDotNetType = GetType(DateTime)
                            Case Else
                                DebugAssert(False, "clDataChangeEventLogger:  Unexpected column type " & oColType)
                                oColDotNetType = GetType(String)
                        End Select
                    Else
                        ' Only the SQL Server, remote and Postgres layers are handled; any other
                        ' layer fails here.
                        Throw New MimevelException("Unknown DBLayer! " & DBLayer.GetType.FullName)
                    End If
                    oTable.Columns.Add(oColName, oColDotNetType)
                End While
            End Using
            gmdtLogDataTable = oTable
        End If
        ' Clone copies the columns but no rows, so each caller gets its own empty buffer and the
        ' cached layout itself never holds data.
        Return gmdtLogDataTable.Clone
    End Function
End Class    'clDataChangeEvent_Logger
