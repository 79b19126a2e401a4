' Reads lists through a result cache, and inserts and updates rows for the engine that owns the
' data block. The GetListNew overloads all lead into one private method. It builds one or two
' query levels, streams rows into a clGetListData and caches the list by its SQL text together
' with the table IDs involved. The insert wrappers set change markers and the user to log, then
' hand the rows to AddNewData_int, which runs INSERT batches in chunks inside one transaction,
' fires before and after change notifications and clears the cache. The update wrappers prepare
' rows the same way and pass them to UpdateData_int with an event flag that names the kind of
' change.
Imports eAgentur
Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports mimevel.common.Exceptions

Namespace Global.eAgentur
Partial Public Class clDataEngine
  Implements IDisposable

#Region "Members"
#End Region

#Region "Data Functions"

  ''' <summary>
  ''' Takes table, fields, filter, sort and the distinct flag from the query object. It passes no
  ''' row limit (-1), turns string decoding on and gives no parameters, so the result can come from
  ''' the cache.
  ''' </summary>
  Public Function GetListNew(oSQL As clSQLQueryNew) As clGetListData
    Return GetListNew(oSQL.From.Table, Nothing, oSQL.Fields, Nothing, oSQL.Where, oSQL.Sort, -1, 0, False, True, oSQL.Distinct, enSqlFlags.None, DirectCast(Nothing, IEnumerable(Of DbParameter)))
  End Function

  ''' <summary>
  ''' Same as the one-argument overload but with parameters; a non-empty list bypasses the cache
  ''' lookup in the private overload.
  ''' </summary>
  Public Function GetListNew(oSQL As clSQLQueryNew, oParams As List(Of DbParameter)) As clGetListData
    Return GetListNew(oSQL.From.Table, Nothing, oSQL.Fields, Nothing, oSQL.Where, oSQL.Sort, -1, 0, False, True, oSQL.Distinct, enSqlFlags.None, oParams)
  End Function


  ''' <summary>
  ''' Uses GetListNew to form a simple one Table Query
  ''' </summary>
  ''' <param name="oTable1"></param>
  ''' <param name="oFilter"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetListNew(oTable1 As mdFieldmap.TableMap.Entry, oFilter As clSQLQueryNew.clFilter) As clGetListData
    ' Selects every field mapped for the table, unsorted and with no row limit; the cache
    ' timestamp argument starts at 0.
    Return GetListNew(oTable1, Nothing, New clSQLQueryNew.clFieldList(oTable1.Fields), Nothing, oFilter, Nothing, -1, 0, False, True, False, enSqlFlags.None, Nothing)
  End Function

  ''' <summary>
  ''' Two-table form with a row limit chosen by the caller. String decoding stays on and distinct
  ''' stays off; lReturnTimeStamp receives the cache timestamp of the returned list.
  ''' </summary>
  Public Function GetListNew(oTable1 As mdFieldmap.TableMap.Entry, oTable2 As mdFieldmap.TableMap.Entry, oFields1 As clSQLQueryNew.clFieldList, oFields2 As clSQLQueryNew.clFieldList, oFilter As clSQLQueryNew.clFilter, oSort As clSQLQueryNew.clSortList, lMaxLines As Integer, ByRef lReturnTimeStamp As Integer, bReturnOneRowForEveryChild As Boolean) As clGetListData
    Return GetListNew(oTable1, oTable2, oFields1, oFields2, oFilter, oSort, lMaxLines, lReturnTimeStamp, bReturnOneRowForEveryChild, True, False, enSqlFlags.None, Nothing)
  End Function

  ''' <summary>
  ''' Builds the query levels and tries the cache; on a miss it streams the rows and stores the
  ''' list. lReturnTimeStamp is handed to GetCacheEntry on lookup, then overwritten with the value
  ''' AddCacheEntry returns, which is also copied into the list.
  ''' </summary>
  Private Function GetListNew(oTable1 As mdFieldmap.TableMap.Entry, oTable2 As mdFieldmap.TableMap.Entry, oFields1 As clSQLQueryNew.clFieldList, oFields2 As clSQLQueryNew.clFieldList, oFilter As clSQLQueryNew.clFilter, oSort As clSQLQueryNew.clSortList, lMaxLines As Integer, ByRef lReturnTimeStamp As Integer, bReturnOneRowForEveryChild As Boolean, bDecodeStrings As Boolean, bDistinct As Boolean, eSqlFlags As enSqlFlags, oSqlParams As IEnumerable(Of DbParameter)) As clGetListData
    Dim oRowStream As clRowStream
    Dim oReturnList As clGetListData
    'Erstell Array mit Tabelle(n) und Feldern
    Dim oQueryParts As clQuery.clQueryLevel()() = Nothing
    ' Each table becomes its own element of the outer array, so a second table adds a second query
    ' level rather than a second entry in the first level.
    If oTable2 IsNot Nothing Then
      oQueryParts = {({New clQuery.clQueryLevel() With {.Table = oTable1, .Fields = oFields1}}), ({New clQuery.clQueryLevel() With {.Table = oTable2, .Fields = oFields2}})}
    Else
      oQueryParts = {({New clQuery.clQueryLevel() With {.Table = oTable1, .Fields = oFields1}})}
    End If

    oRowStream = New clRowStream(Me, oQueryParts, oFilter, oSort, lMaxLines, bReturnOneRowForEveryChild, bDecodeStrings, bDistinct, eSqlFlags)

    ' The cache key is the SQL text alone, and with parameters the same text can yield different
    ' rows. So the lookup is skipped and the parameters go to the stream instead.
    If oSqlParams Is Nothing OrElse oSqlParams.Any = False Then
      oReturnList = DirectCast(moCache.GetCacheEntry(oRowStream.SQL, lReturnTimeStamp), clGetListData)
      If oReturnList IsNot Nothing Then
        Return oReturnList
      End If
    Else
      oRowStream.Parameters = oSqlParams
    End If

    ' Start must run before GetNewRow; GetNewRow fills oRow ByRef and returns False once the
    ' stream has no more rows.
    oRowStream.Start()
    oReturnList = New clGetListData
    'Jetzt alle Rows in Collection einfügen
    Dim oRow As clRowData = Nothing
    While oRowStream.GetNewRow(oRow)
      oReturnList.Rows.Add(oRow)
    End While
    ' Copies the stream's truncation flag so callers can tell the list may be incomplete.
    oReturnList.Truncated = oRowStream.DataTruncated

    ' These table IDs are stored with the cache entry next to its SQL key.
    Dim ArrTables(-1) As String
    If oTable2 Is Nothing Then
      ArrTables = {oTable1.TableID}
    Else
      ArrTables = {oTable1.TableID, oTable2.TableID}
    End If

    lReturnTimeStamp = moCache.AddCacheEntry(oRowStream.SQL, ArrTables, oReturnList, False, -1)
    oReturnList.Timestamp = lReturnTimeStamp
    Return oReturnList
  End Function

#End Region

#Region "New Save-Methods Part 5"

#Region "AddNewData"

  ''' <summary>
  ''' Marks a row as changed in one of two ways. When the settings say the process acts as XML
  ''' transfer server, it stamps the replication date with the current time; otherwise it sets the
  ''' Changed flag.
  ''' </summary>
  Private Shared Sub SetChanged(oRowdata As clRowData)
    If mdGlobals.Settings.DBProps.ActAsXmltransferServer.Value Then
      oRowdata.ReplicationDate = Date.Now
    Else
      oRowdata.Changed = True
    End If
  End Sub

  Public Function CheckUniqueID(UniqueID As String, strTableID As String) As Boolean
    Return CheckUniqueID(ExecLayer, UniqueID, strTableID)
  End Function

  ''' <summary>
  ''' Looks for the key in the table named by strTableID and returns True when the scalar query
  ''' yields Nothing. Only the key is compared, so a key used under any owner counts as taken.
  ''' </summary>
  Public Shared Function CheckUniqueID(ExecLayer As clExecLayer, UniqueID As String, strTableID As String) As Boolean
    Dim oTable As mdFieldmap.TableMap.Entry
    Dim strSQL As String
    Dim oOwnerfield As mdFieldmap.FieldMap.Entry
    Dim strSQLTemp As String

    oTable = mdGlobals.TableMap.Item(strTableID)
    oOwnerfield = oTable.OwnerField

    'Baue SQL
    strSQL = "select " & oOwnerfield.RealFieldName & " from " & oOwnerfield.Table.SQLTableName & " where "

    strSQLTemp = GetSQLPart(oTable.KeyField, UniqueID, False, mdPublicEnums.enClause_Operator.Clause_Equals, -1)
    strSQL = strSQL & strSQLTemp
    If ExecLayer.ExecuteScalar(strSQL, Nothing, -1, True) Is Nothing Then
      'Nix gefunden, KEY ist Unique
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Unlike the shared overload, a match needs both key and owner, so the same key under another
  ''' owner is reported as unique.
  ''' </summary>
  Public Function CheckUniqueID(oRowIdentifier As clRowIdentifier) As Boolean
    Dim oKeyField As mdFieldmap.FieldMap.Entry
    Dim oOwnerfield As mdFieldmap.FieldMap.Entry
    Dim strSQL As String

    oOwnerfield = oRowIdentifier.Table.OwnerField
    oKeyField = oRowIdentifier.Table.KeyField

    'Baue SQL
    strSQL = "SELECT " & oKeyField.RealFieldName & " FROM " & oRowIdentifier.Table.SQLTableName &
      " WHERE " & GetSQLPart(oKeyField, oRowIdentifier.Key, False, mdPublicEnums.enClause_Operator.Clause_Equals, -1) & " AND " & GetSQLPart(oOwnerfield, oRowIdentifier.Owner, False, mdPublicEnums.enClause_Operator.Clause_Equals, -1)
    If ExecLayer.ExecuteScalar(strSQL, Nothing, -1, True) Is Nothing Then
      'Nix gefunden, KEY ist Unique
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' True exactly when a row with this key and owner was found.
  ''' </summary>
  Public Function CheckIDExists(oRowIdentifier As clRowIdentifier) As Boolean
    Return Not CheckUniqueID(oRowIdentifier)
  End Function

  ''' <summary>
  ''' Picks the user name to log: an explicit strUser wins, then the logged-in user's UserID, then
  ''' the domain user name from mdActiveDirectory.
  ''' </summary>
  Friend Shared Function GetUsernameForLogging(Optional strUser As String = Nothing) As String
    If strUser IsNot Nothing Then
      Return strUser
    Else
      If mdGlobals.User IsNot Nothing Then
        Return mdGlobals.User.UserID
      Else
        Return mdActiveDirectory.GetUserNameWithDomain()
      End If
    End If
  End Function

  ''' <summary>
  ''' Single-row insert with removal of deleted-record entries turned on. It returns the row's key,
  ''' which must already be set because AddNewData_int rejects empty keys.
  ''' </summary>
  Public Shared Function AddNewData(Datablock As clDataBlock, oRowdata As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As String
    SetChanged(oRowdata)

    Call Datablock.GetDataEngine.AddNewData_int(Datablock, {oRowdata}, True, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, oSaveSession)
    Return oRowdata.Key
  End Function

  ''' <summary>
  ''' Batch insert. The result can hold more rows than were passed in, because rows returned by
  ''' after-insert observers are appended.
  ''' </summary>
  Public Shared Function AddNewData(Datablock As clDataBlock, oProgress As clProgressCallback, arrRowData() As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As IEnumerable(Of clRowData)
    For Each Row In arrRowData
      SetChanged(Row)
    Next

    Return Datablock.GetDataEngine.AddNewData_int(Datablock, arrRowData, True, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oProgress, oSaveSession)
  End Function

  ''' <summary>
  ''' Skips removal of deleted-record entries (bCheckDeleted False), logs under the resolved current
  ''' user and builds a new save session from the row identifier.
  ''' </summary>
  Public Shared Function AddNewData_Fast(Datablock As clDataBlock, oRowdata As clRowData) As String
    SetChanged(oRowdata)
    Call Datablock.GetDataEngine.AddNewData_int(Datablock, {oRowdata}, False, GetUsernameForLogging(), clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, New clDataBlock.clSaveSession(oRowdata.Identifier))
    Return oRowdata.Key
  End Function

  ''' <summary>
  ''' Neuer Datensatz ohne Changed-Flag hinzufügen
  ''' </summary>
  ''' <param name="Datablock"></param>
  ''' <param name="oRowdata"></param>
  ''' <param name="strUser"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function AddNewData_NoChangedFlag(Datablock As clDataBlock, oRowdata As clRowData, strUser As String) As String
    ' SetChanged is not called, so neither the Changed flag nor the replication date is touched.
    ' strUser is passed on as given, without the fallback of GetUsernameForLogging.
    Call Datablock.GetDataEngine.AddNewData_int(Datablock, {oRowdata}, True, strUser, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, New clDataBlock.clSaveSession(oRowdata.Identifier))
    Return oRowdata.Key
  End Function

  Public Shared Function AddNewData_NoChangedFlag_Sync(Datablock As clDataBlock, oRowdata As clRowData, strUser As String) As String
    ' The Synchronizing flag also keeps the row's verified data, because AddNewData_int removes it
    ' for other event types only.
    Call Datablock.GetDataEngine.AddNewData_int(Datablock, {oRowdata}, True, strUser, clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, Nothing, New clDataBlock.clSaveSession(oRowdata.Identifier))
    Return oRowdata.Key
  End Function

  ''' <summary>
  ''' Same as the batch AddNewData, but observers receive the Anonymise flag in addition to
  ''' Before/After and AddNew.
  ''' </summary>
  Public Shared Function AddNewData_Anonymise(Datablock As clDataBlock, oProgress As clProgressCallback, arrRowData() As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As IEnumerable(Of clRowData)
    For Each Row In arrRowData
      SetChanged(Row)
    Next
    Return Datablock.GetDataEngine.AddNewData_int(Datablock, arrRowData, True, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.Anonymise, oProgress, oSaveSession)
  End Function

  ''' <summary>
  ''' The ApplyConfig flag also lets a row with an empty version field pass even when its key fails
  ''' clCounter.ValidateKey.
  ''' </summary>
  Public Shared Function AddNewData_ApplyConfig(Datablock As clDataBlock, oProgress As clProgressCallback, arrRowData() As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing) As IEnumerable(Of clRowData)
    For Each Row In arrRowData
      SetChanged(Row)
    Next
    Return Datablock.GetDataEngine.AddNewData_int(Datablock, arrRowData, True, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig, oProgress, oSaveSession)
  End Function

  ''' <summary>
  ''' Insert a row without any logging
  ''' </summary>
  ''' <remarks></remarks>
  Friend Sub AddNewData_NoLog(arrRows As clRowData(), bCheckDeleted As Boolean, Optional strUser As String = Nothing, Optional oProgress As clProgressCallback = Nothing)
    ' With DataBlock Nothing, AddNewData_int creates no bulk-log transaction info and runs no
    ' change observers, and there is no save session.
    For Each Rowdata In arrRows
      SetChanged(Rowdata)
    Next
    AddNewData_int(Nothing, arrRows, bCheckDeleted, strUser, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oProgress, Nothing)
  End Sub

  ''' <summary>
  ''' Inserts rows in chunks inside one transaction. For each row it checks rights, progress, key
  ''' and owner, builds an INSERT, may queue removal of deleted-record entries and runs the
  ''' before-observers. For each chunk it executes the collected SQL, clears the cache and runs the
  ''' deferred after-observers.
  ''' </summary>
  Private Function AddNewData_int(DataBlock As clDataBlock, arrRows() As clRowData, bCheckDeleted As Boolean, strUser As String, lAdditionalMessageEventType As clDataChangeEventMgr.enChangeEventMessageType, oProgress As clProgressCallback, oSaveSession As clDataBlock.clSaveSession) As IEnumerable(Of clRowData)
    Dim oTransaction As clExecLayer.clSqlTransaction = Nothing
    Dim NewRows As New List(Of clRowData)
    Dim objException As Exception = Nothing

    ' Remembers whether the block already had transaction info, so that Finally removes only info
    ' created in this call.
    Dim TempTransactionInfo = DataBlock?.CurrentTransactionInfo
    ' Bulk logging is switched on only for multi-row inserts with a data block, and not when
    ' DBLayer reports Postgres or the remote live database; LogBulk at the end writes it out.
    If arrRows.Length > 1 AndAlso DataBlock IsNot Nothing Then
      If DataBlock.CurrentTransactionInfo Is Nothing Then DataBlock.CurrentTransactionInfo = New clSimpleTransactionInfo()
      CType(DataBlock.CurrentTransactionInfo, clSimpleTransactionInfo).BulkLog = Not mdGlobals.DBLayer.Postgres() AndAlso Not mdGlobals.DBLayer.MimevelLiveRemoteDb()
    End If

    Try
      ' All chunks share this transaction, so any exception rolls back every chunk, including
      ' chunks already executed.
      oTransaction = Me.ExecLayer.TryBeginTrans

      Dim TotalCount = 0

      ' Keys come from a running counter divided by 1000 in integer arithmetic, and the counter is
      ' incremented before the division. So 2500 rows give chunk 0 with rows 1–999, chunk 1 with
      ' rows 1000–1999 and chunk 2 with rows 2000–2500 (501 rows).
      For Each oGroup In arrRows.GroupBy(Function(r) Interlocked.Increment(TotalCount) \ 1000, Function(Chunk, Rows) New With {Chunk, Rows})
        ' Sized up front for one million characters, because a whole chunk of statements is
        ' gathered before a single Execute.
        Dim oSQLBig As New StringBuilder(1000000)
        Dim changedEventActions As New List(Of Func(Of Object))
        Dim lstToDeleteDeleted As New List(Of clRowIdentifier)

        For Each oRowdata In oGroup.Rows
          ' Runs per row before any SQL is built; if it throws, the Catch block rolls back the
          ' whole transaction.
          RequiresDatabaseChangeRight(DataBlock, oRowdata, "Neue Datensätze in Tabelle {0} einzufügen")

          If oProgress IsNot Nothing Then
            oProgress.Increment(1, Nothing)
            ' Cancelling throws, which rolls back all chunks, not only the current one.
            If oProgress.UserTerminated Then Throw New MimevelException("Die Neuanlage wurde abgebrochen.")
          End If

          ' When display fields exist, the steps below work on a clone without them, and the
          ' caller's row object is not changed by these steps.
          oRowdata = RemoveDisplayValues(oRowdata)

          ' Rights were checked just above, so the query builder skips its own database-right
          ' check.
          Dim oSQL As New clSQLQuery(Me) With {.SkipDataBaseRightCheck = True}
          Dim oDelQuery As clSQLQuery = Nothing

          oSQL.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_INSERT

          oRowdata.SetCreatedData(strUser)
          oRowdata.SetModifiedData(strUser)

          'Verified flags
          If lAdditionalMessageEventType <> clDataChangeEventMgr.enChangeEventMessageType.Synchronizing Then oRowdata.RemoveVerifiedData()

          'Zeilendaten einpacken
          oSQL.AddFieldsAndValues(oRowdata.ToFieldDataArray)
          ' Special data is added after the normal fields, in the same INSERT.
          oSQL.AddFieldsAndValues(oRowdata.SpecialData)
          ' The database generates no key here: auto-counter integer keys are refused and an empty
          ' key is an error, so callers must assign the key beforehand.
          If oRowdata.Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterInt Then Throw New MimevelException("AddNewData: Keine Unterstützung für Autocounter Int!")
          If String.IsNullOrEmpty(oRowdata.Key) Then Throw New MimevelException("AddNewData: Der Key darf nicht leer sein!")
          ' An invalid key passes only for ApplyConfig, when the table has a version column and
          ' the row carries that field with an empty value; any other invalid key throws.
          If clCounter.ValidateKey(oRowdata.Key, oRowdata.TableID) = False Then
            If oRowdata.Table.ContainsVersionColumn AndAlso oRowdata.ContainsField(oRowdata.Table.VersionField) AndAlso oRowdata.FieldData(oRowdata.Table.VersionField, Nothing).Empty AndAlso lAdditionalMessageEventType = clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig Then
              'Check-In bei ApplyConfig
            Else
              Throw New MimevelException($"AddNewData: Der Key {oRowdata.Key} enthält nicht erlaubte Zeichen!")
            End If
          End If
          ' A Nothing owner skips this check, because the null-propagated length compares as
          ' Nothing. An owner of 51 characters throws.
          If oRowdata.Owner?.Length > 50 Then Throw New MimevelException($"AddNewData: Der Owner darf nur maximal {50} Zeichen lang sein!")

          ' With bCheckDeleted, the row's identifier is queued so that deleted-record entries for
          ' the same key and owner are removed in the same chunk.
          If bCheckDeleted Then
            'Delete GD für diesen Datensatz abschicken
            If Not mdGlobals.DBLayer.WebPostgres Then
              'Wenn noch eine DEL-Einträge da sind, löschen
              oDelQuery = New clSQLQuery(Me) With {.StatementType = clSQLQuery.STATEMENT_TYPE.TYPE_SELECT, .MaxRecords = 1}
              ' The lookup reads one value of field 94901 where field 94000 equals table ID,
              ' underscore and key (table "12" with key "A1" gives "12_A1") and field 94999 equals
              ' the owner.
              oDelQuery.AddField("94901", "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, clSQLQuery.enExpressionType.NormalField, "")
              oDelQuery.AddSimpleWhereClause("94000", oRowdata.Table.TableID & "_" & oRowdata.Key, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)
              oDelQuery.AddSimpleWhereClause("94999", oRowdata.Owner, "", clSQLQuery.GROUPFUNC.GROUPFUNC_GROUP, mdPublicEnums.enClause_Operator.Clause_Equals, mdPublicEnums.WHERE_CLAUSE_LOGIC.LOGIC_AND, False)

              'Replikationsdatum muss gesetzt werden
              If Not oSQL.Values.Exists(oRowdata.Table.TableID & "901") Then
                oSQL.AddField(oRowdata.Table.ReadOnlyField)
              End If

              ' Unless the row already has a non-empty replication date, the value is the SQL text
              ' of oDelQuery with the third argument True. The WebPostgres branch passes a plain
              ' date with False instead.
              If oRowdata.IndexOfField(oRowdata.Table.ReplicationDateField) = -1 OrElse String.IsNullOrEmpty(oRowdata.FieldData(oRowdata.Table.ReplicationDateField, Nothing).Text) Then
                oSQL.AddValue(oDelQuery.SQL, oRowdata.Table.ReplicationDateField.FieldID, True)
              End If
            Else
              ' On WebPostgres no lookup query is built, and the replication date is set to the
              ' current time even if the row already carries one.
              oSQL.AddValue(Date.Now, oRowdata.Table.ReplicationDateField.FieldID, False)
            End If

            lstToDeleteDeleted.Add(oRowdata.Identifier)
          End If

          ' One session object serves both the before-notification and the deferred
          ' after-notification, so changes observers make to it are seen by both.
          Dim oChangeEventActions As New clDataChangeEventMgr.clSession With {
            .SQL = oSQL,
            .RowNew = oRowdata,
            .User = strUser,
            .SaveSession = oSaveSession
          }

          ' Observers run only when EnableChangeObserver is set and a data block exists.
          If EnableChangeObserver AndAlso DataBlock IsNot Nothing Then
            ' A failed before-notification skips only this row: no INSERT is appended for it and
            ' the loop goes on with the next row.
            If mdGlobals.DataChangeEventMgr.Notify(DataBlock, clDataChangeEventMgr.enChangeEventMessageType.Before Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or lAdditionalMessageEventType, oChangeEventActions).OK = False Then
              'Die Validierung oder eine andere Art von Prüfung ist nicht in Ordnung. Der Vorgang muss abgebrochen werden
              'Andernfalls würden differente Datenstände gespeichert
              Continue For
            End If
            ' The after-notification is only queued here as a closure and runs once the chunk's
            ' SQL has executed; each closure captures this iteration's session object.
            If mdGlobals.DataChangeEventMgr.IsEventRegistered(oRowdata.TableID, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or lAdditionalMessageEventType) Then
              changedEventActions.Add(Function() mdGlobals.DataChangeEventMgr.Notify(DataBlock, clDataChangeEventMgr.enChangeEventMessageType.After Or clDataChangeEventMgr.enChangeEventMessageType.AddNew Or lAdditionalMessageEventType, oChangeEventActions))
            End If
          End If

          ' Statements are ended with semicolons so the whole chunk runs as one batch.
          oSQLBig.AppendLine(oSQL.SQL & ";")
        Next

        ' Deleted-record entries are removed after the inserts, in the same batch and transaction.
        If lstToDeleteDeleted.Count > 0 Then
          'Gelöschte Datensätze löschen
          If Not mdGlobals.DBLayer.WebPostgres Then
            ' The filter is built with AND and then switched to OR, so one DELETE matches any of
            ' the queued identifiers.
            Dim filter = New clSQLQueryNew.clFilter(WHERE_CLAUSE_LOGIC.LOGIC_AND)
            filter.Logic = WHERE_CLAUSE_LOGIC.LOGIC_OR
            For Each ident In lstToDeleteDeleted
              filter.Parts.Add(New clSQLQueryNew.clConditionDeleted(ident))
            Next
            oSQLBig.AppendLine("DELETE FROM " & xtbl.DL.Table.SQLTableName & " WHERE " & filter.GetSQL)
          Else
            ' WebPostgres uses a deleted table per source table, named from the lower-cased table
            ' ID. Single quotes in key and owner are doubled, so key O'K is written as 'O''K', and
            ' a Nothing key or owner becomes an empty string.
            For Each ident In lstToDeleteDeleted
              'Delete all other rows for the identifier (e.g. one for create, one for update)
              Dim delSql = "DELETE FROM t" & ident.TableID.ToLower & "_deleted" &
                " WHERE t" & ident.TableID.ToLower & "id = '" & If(ident.Key, "").Replace("'", "''") & "'" &
                " AND t" & ident.TableID.ToLower & "owner = '" & If(ident.Owner, "").Replace("'", "''") & "';"
              oSQLBig.AppendLine(delSql)
            Next
          End If
        End If

        ' An empty buffer means every row of the chunk was stopped by a before-observer and no
        ' deletions were queued. Then nothing is executed and no after-observers run.
        If oSQLBig.Length Then
          ExecLayer.Execute(oSQLBig.ToString, True, -1, True)

          ' Cache entries are dropped only after the SQL ran, so a failing Execute leaves the
          ' cache as it was.
          moCache.EmptyCache(arrRows)
          If bCheckDeleted AndAlso Not mdGlobals.DBLayer.WebPostgres Then
            moCache.EmptyCache("94") 'Cache ist qry-orientiert, daher alle SQL mit 94
          End If

          ' Only the rows of the chunk just executed are set to ready.
          For Each row In oGroup.Rows
            row.Status = clRowData.enRowStatus.enReady
          Next
          NewRows.AddRange(arrRows)

          ' Deferred after-notifications run in the order the rows were processed; any result that
          ' is an IEnumerable(Of clRowData) is appended to the returned list.
          For Each qryAction In changedEventActions
            Dim result = qryAction()
            If TypeOf (result) Is clDataChangeEventMgr.NotifyResult Then
              If CType(result, clDataChangeEventMgr.NotifyResult).HasResults Then
                For Each r In CType(result, clDataChangeEventMgr.NotifyResult).Results
                  If TypeOf (r) Is IEnumerable(Of clRowData) Then
                    NewRows.AddRange(r)
                  End If
                Next
              End If
            End If
          Next
        Else
          'Wenn wir hier landen, werden dieser Gruppe keine neuen DS hinzugefügt. Dann wurden außerdem alle neuen DS durch den Observer abgefangen und nicht hinzugefügt.
          'Der Observer ist für die weiteren DS (falls in der Liste oArdetails mehrere stehen) zuständig.
          'Die Schleife wird jetzt fortgesetzt. Die Statements für die übrigen Tabellen gesammelt ausgeführt.
        End If
      Next

      ' Writes the entries gathered while BulkLog was on; this runs inside the transaction, before
      ' the commit.
      clDataChangeEvent_Logger.LogBulk(DataBlock)

      Me.ExecLayer.CommitTrans(oTransaction)
    Catch ex As Exception
      ' The exception is kept so that the second rollback attempt in Finally cannot replace it.
      objException = ex
      Me.ExecLayer.RollbackTrans(oTransaction)
      Throw
    Finally
      ' Resets bulk logging and clears collected log rows whether the insert succeeded or failed,
      ' so later saves on the block start without them.
      If DataBlock IsNot Nothing Then
        If DataBlock.CurrentTransactionInfo IsNot Nothing Then
          CType(DataBlock.CurrentTransactionInfo, clSimpleTransactionInfo).BulkLog = False
          If CType(DataBlock.CurrentTransactionInfo, clSimpleTransactionInfo).LogEntries IsNot Nothing Then
            CType(DataBlock.CurrentTransactionInfo, clSimpleTransactionInfo).LogEntries.Rows.Clear()
          End If
        End If
        ' Transaction info created in this call is removed; info that was already on the block
        ' stays.
        If TempTransactionInfo Is Nothing Then DataBlock.CurrentTransactionInfo = Nothing
      End If

      ' A rollback is attempted on every exit. If it throws, the exception caught from the body,
      ' when there is one, is rethrown instead of the rollback error.
      Try
        Me.ExecLayer?.RollbackTrans(oTransaction)
      Catch ex As Exception
        If objException IsNot Nothing Then
          Throw objException
        Else
          Throw
        End If
      End Try
    End Try

    Return NewRows
  End Function

  ''' <summary>
  ''' Returns the input unchanged when it has no display fields. Otherwise it clones once and
  ''' removes each display field from the clone while iterating the original's field list.
  ''' </summary>
  Private Shared Function RemoveDisplayValues(oRowDataOriginal As clRowData) As clRowData
    Dim oRowData As clRowData = oRowDataOriginal
    For Each oField In oRowDataOriginal.Fields
      If TypeOf (oField) Is mdFieldmap.clDisplayField Then
        oRowData = oRowDataOriginal.Clone
        Exit For
      End If
    Next

    If oRowData Is oRowDataOriginal Then Return oRowDataOriginal

    For Each oField In oRowDataOriginal.Fields
      If TypeOf (oField) Is mdFieldmap.clDisplayField Then
        oRowData.RemoveField(oField)
      End If
    Next

    Return oRowData
  End Function

#End Region

#Region "UpdateData"

  ''' <summary>
  ''' Display values are removed first; if no fields remain, the row is neither marked changed nor
  ''' passed on.
  ''' </summary>
  Public Shared Sub UpdateData(DataBlock As clDataBlock, oRowData As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    oRowData = RemoveDisplayValues(oRowData)

    If oRowData.Fields.Count <> 0 Then
      SetChanged(oRowData)
      DataBlock.GetDataEngine.UpdateData_int(DataBlock, Nothing, {oRowData}, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, oSaveSession)
    End If
  End Sub

  ''' <summary>
  ''' Unlike the single-row overload, this one does not remove display values here and passes every
  ''' row on, even one without fields.
  ''' </summary>
  Public Shared Sub UpdateData(oDatablock As clDataBlock, oProgress As clProgressCallback, arrRowData() As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    For Each Row In arrRowData
      SetChanged(Row)
    Next
    oDatablock.GetDataEngine.UpdateData_int(oDatablock, Nothing, arrRowData, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.NoFlags, oProgress, oSaveSession)
  End Sub

  ''' <summary>
  ''' Builds a ready row that carries only the identifier and fresh modification data. SetChanged is
  ''' not called, and strUser goes to SetModifiedData unresolved.
  ''' </summary>
  Public Shared Sub Touch(DataBlock As clDataBlock, oRowIdentifier As clRowIdentifier, Optional strUser As String = Nothing)
    Dim oRowData As clRowData
    oRowData = New clRowData(oRowIdentifier) With {.Status = clRowData.enRowStatus.enReady}
    oRowData.SetModifiedData(strUser)
    DataBlock.GetDataEngine.UpdateData_int(DataBlock, Nothing, {oRowData}, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, Nothing)
  End Sub

  Public Shared Sub UpdateData_Sync(DataBlock As clDataBlock, oRowData As clRowData, Optional strUser As String = Nothing)
    SetChanged(oRowData)
    If mdGlobals.Settings.DBProps.ActAsXmltransferServer.Value Then
      oRowData.ReplicationDate = Date.Now
    End If
    DataBlock.GetDataEngine.UpdateData_int(DataBlock, Nothing, {oRowData}, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Without SetChanged, the Changed flag and the replication date stay as the caller left them.
  ''' </summary>
  Public Shared Sub UpdateData_NoChangedFlag_Sync(DataBlock As clDataBlock, oRowData As clRowData, Optional strUser As String = Nothing)
    DataBlock.GetDataEngine.UpdateData_int(DataBlock, Nothing, {oRowData}, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.Synchronizing, Nothing, Nothing)
  End Sub

  'Patchdateien für erweiterte DL-Struktur erzeugen
  Friend Sub UpdateData_Patch(DataBlock As clDataBlock, rdOriginalRow As clRowData, rdRow As clRowData, strUser As String)
    ' Passes the original row next to the changed one, where the other wrappers pass Nothing;
    ' strUser is used as given.
    UpdateData_int(DataBlock, {rdOriginalRow}, {rdRow}, strUser, clDataChangeEventMgr.enChangeEventMessageType.NoFlags, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' The Anonymise flag goes to UpdateData_int together with progress and save session.
  ''' </summary>
  Public Shared Sub UpdateData_Anonymise(Datablock As clDataBlock, oProgress As clProgressCallback, arrRowData() As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    For Each Row In arrRowData
      SetChanged(Row)
    Next
    Datablock.GetDataEngine.UpdateData_int(Datablock, Nothing, arrRowData, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.Anonymise, oProgress, oSaveSession)
  End Sub

  Public Shared Sub UpdateData_ApplyConfig(Datablock As clDataBlock, oProgress As clProgressCallback, arrRowData() As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    For Each Row In arrRowData
      SetChanged(Row)
    Next
    Datablock.GetDataEngine.UpdateData_int(Datablock, Nothing, arrRowData, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.ApplyConfig, oProgress, oSaveSession)
  End Sub

  ''' <summary>
  ''' Same steps as the single-row UpdateData, but with the ChangedArchiveStorage event flag.
  ''' </summary>
  Friend Shared Sub UpdateData_ChangedArchiveStorage(DataBlock As clDataBlock, oRowData As clRowData, Optional strUser As String = Nothing, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    oRowData = RemoveDisplayValues(oRowData)

    If oRowData.Fields.Count <> 0 Then
      SetChanged(oRowData)
      DataBlock.GetDataEngine.UpdateData_int(DataBlock, Nothing, {oRowData}, GetUsernameForLogging(strUser), clDataChangeEventMgr.enChangeEventMessageType.ChangedArchiveStorage, Nothing, oSaveSession)
    End If
  End Sub

#End Region

#End Region


End Class
End Namespace
