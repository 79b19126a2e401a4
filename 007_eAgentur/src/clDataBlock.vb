' Keeps one current record per table in a concurrent dictionary and loads it from the database on
' demand, using prefetched rows instead of a query when one matches. Windows Forms controls are
' bound to those rows through their tag instructions: FillControls walks a control tree and fills
' lists, then descriptions, then values, while GatherControlDataForUpdate walks it back to collect
' field values and check validation errors. SaveForms joins the two: it writes the collected
' values into the loaded row, then adds the row or updates only its changed fields through
' clDataEngine. Cache change events reset matching rows to empty so the next GetRow queries them
' again, and Dispose releases the data engine unless the connection is shared.
Imports System.Collections.Concurrent
Imports eAgentur.Net.BankTools
Imports mimevel.common.Exceptions
Imports eAgentur.mdTypes
Imports eAgentur.mdToolsPrivate

<DebuggerDisplay("clDataBlock #{mnDataBlockInstanceId} Rows={moRows} Creator={Creator} Disposed={IsDisposed} DB={moDataEngine.DBInfo.Database} PrefetchedRows={PrefetchedRows} IsSharedConn={IsSharedConnection}")>
Public Class clDataBlock
  Implements IDisposable

#Region "External class interfaces"

#Region "Enumerations"
  ''' <summary>
  '''   Flags that determine whether and which list data on unsaved records is added to the DataList field
  ''' </summary>
  Friend Enum enListUnsavedRowsMode
    ''' <summary>
    ''' Read only in FillControlList, where any value other than enNever lets the block's own
    ''' unsaved row be added to a list; enOnlyIfNoRowsExist and enAlways take the same path there.
    ''' Each block starts with enNever, and Clone copies the setting to the new block.
    ''' </summary>
    enNever
    enOnlyIfNoRowsExist
    enAlways
  End Enum

  ''' <summary>
  ''' The values nest as bit masks: UniqueIDs is 1, Rows and KeepRowReferences are 3, CloneRows is
  ''' 7. HasFlag(Rows) therefore holds for 3 and 7 but not for 1, and HasFlag(CloneRows) holds only
  ''' for 7. Clone and SetUniqueIDsFrom use this to choose between copying identifiers, sharing row
  ''' objects and cloning rows. Because the masks are supersets, passing CloneRows also implies Rows
  ''' and UniqueIDs.
  ''' </summary>
  <Flags>
  Public Enum enCloneFlags
    ''' <summary>
    '''   Add UniqueIDs only
    ''' </summary>
    UniqueIDs = 1
    ''' <summary>
    '''   Reference Rows
    ''' </summary>
    Rows = 3
    ''' <summary>
    '''   Reference Rows (Same as Rows)
    ''' </summary>
    KeepRowReferences = 3
    ''' <summary>
    '''   Clone Rows
    ''' </summary>
    CloneRows = 7
  End Enum

  ''' <summary>
  '''   Specifies when and how fields are filled with data for this datablock.
  ''' </summary>
  <Flags()> Public Enum enFillMode
    ''' <summary>
    ''' The first three values are independent bits that FillControl tests one at a time with And,
    ''' so enFillAll (7) runs list filling, then descriptions, then field data. The combined members
    ''' are only shorthands for those bits.
    ''' </summary>
    enFillFields = 1
    enFillDesc = 2
    enFillLists = 4
    enFillDescAndFields = enFillDesc Or enFillFields
    enFillDescAndLists = enFillDesc Or enFillLists
    enFillFieldsAndLists = enFillFields Or enFillLists
    enFillAll = enFillDesc Or enFillFields Or enFillLists
    ''' <summary>The parent record (base) of a detail control is replaced or reset.</summary>
    enReplaceBase = 8
    ''' <summary>
    ''' enReplaceBase (8) and enResetBase (16) lie outside the three fill bits, so FillControl
    ''' ignores them; they matter only to code that checks them explicitly, for example through
    ''' FillmodeComparer.
    ''' </summary>
    enResetBase = 16
  End Enum
#End Region

  Public Interface IFillable
    ''' <summary>
    ''' FillControls_Int collects controls that implement this interface and calls Fill only after
    ''' the rest of their control collection has been processed, always leaving oControlData at its
    ''' default. It then runs the tag-based FillControl on the same control.
    ''' </summary>
    Sub Fill(nMode As enFillMode, oIdentifier As clRowIdentifier, Optional oControlData As Dictionary(Of String, Object) = Nothing)
  End Interface

  ''' <summary>
  ''' Carried through one save: SaveForms creates it from the record identifier when the caller
  ''' passes none, and hands it to multi-row, address and tab-definition controls during gathering
  ''' and to clDataEngine when adding or updating. This way every part of one save works with the
  ''' same root record.
  ''' </summary>
  Public Class clSaveSession
    Public RootObject As clRowIdentifier
    Public TargetCase As clCase
    Public Process As clProcess

    Public Sub New(ri As clRowIdentifier)
      RootObject = ri
    End Sub

    ''' <summary>
    ''' oCase is only copied into TargetCase and never reassigned, so the ByRef has no visible
    ''' effect on the caller's variable.
    ''' </summary>
    Public Sub New(ri As clRowIdentifier, ByRef oCase As clCase)
      RootObject = ri
      TargetCase = oCase
    End Sub
  End Class
#End Region

#Region " Public Section "
  ''' <summary>
  ''' Holds one clRowData per table entry, with key equality decided by the comparer passed in; the
  ''' block itself passes TableComparerWithAlias. Remove and Add are shadowed with simpler
  ''' signatures on top of the concurrent base, and AddOrSet gives replace-or-insert behaviour.
  ''' </summary>
  Public Class clRowsDictionary
    Inherits ConcurrentDictionary(Of mdFieldmap.TableMap.Entry, clRowData)

    Public Sub New(ByVal comparer As IEqualityComparer(Of mdFieldmap.TableMap.Entry))
      MyBase.New(comparer)
    End Sub

    ''' <summary>
    ''' TryRemove discards both the removed row and its result, so removing a table that has no row
    ''' is silently ignored instead of throwing.
    ''' </summary>
    Public Shadows Sub Remove(table As mdFieldmap.TableMap.Entry)
      Dim out As clRowData = Nothing
      MyBase.TryRemove(table, out)
    End Sub

    ''' <summary>
    ''' Adds the row, or throws MimevelException when the table already has a row.
    ''' </summary>
    Public Shadows Sub Add(oTable As mdFieldmap.TableMap.Entry, oRow As clRowData)
      ' AddOrUpdate inserts when the key is absent. When the key is present, the update factory
      ' runs and throws, so the existing row stays in place and the caller gets the duplicate-key
      ' exception. The factory ignores its arguments, which Visual Basic allows through relaxed
      ' delegate conversion.
      MyBase.AddOrUpdate(oTable, oRow, Function()
                                         Throw New MimevelException($"Duplicate key {oTable.TableID}")
                                       End Function)
    End Sub

    ''' <summary>
    ''' The update factory returns the new row, so after the call oRow is stored for the table
    ''' whether or not a row existed before.
    ''' </summary>
    Public Sub AddOrSet(oTable As mdFieldmap.TableMap.Entry, oRow As clRowData)
      MyBase.AddOrUpdate(oTable, oRow, Function() oRow)
    End Sub
  End Class

  ''' <summary>
  ''' Taken from the shared counter with Interlocked.Increment in the constructor, so blocks created
  ''' concurrently still get distinct numbers; it appears only in the debugger display.
  ''' </summary>
  Private mnDataBlockInstanceId As Integer
  ''' <summary>
  '''   Comprises the Rows loaded with this DataBlock.
  ''' </summary>
  ''' <remarks>
  '''   DO NOT WORK WITH THIS DIRECTLY. USE GetRow with a valid table for retrieving a row!
  ''' </remarks>
  Private moRows As New clRowsDictionary(New mdFieldmap.TableMap.Entry.TableComparerWithAlias)

  ''' <summary>
  ''' When the owner of a control collection has a string tag containing this text (compared without
  ''' regard to case), GatherControlDataForUpdate returns at once. Nothing below that owner is then
  ''' collected, validated or saved.
  ''' </summary>
  Private Const constNoSaveTag = "nosave"

  ''' <summary>
  ''' Supplies FieldMap, TableMap and ExecLayer to every query here. Dispose disposes it only when
  ''' IsSharedConnection is False and then sets the field to Nothing, so members that reach the
  ''' engine cannot be used after disposal.
  ''' </summary>
  Private moDataEngine As clDataEngine

#Region " Public Properties "

  ''' <summary>
  ''' Checked only by GetRow(table): when True, a row whose status is enEmpty is queried before it
  ''' is returned; when False, the empty row is returned as it is. GetRow(identifier) queries empty
  ''' rows regardless of this flag.
  ''' </summary>
  Public AutoQueryData As Boolean = True
  ''' <summary>
  '''   A string to identify the current creator of this datablock (only for logging purposes)
  ''' </summary>
  ''' <remarks>
  '''   Ignored in DefaultEqualityComparer
  ''' </remarks>
  Public Creator As String

  ''' <summary>
  ''' Set at the start of Dispose and never reset.
  ''' </summary>
  Public ReadOnly Property IsDisposed As Boolean
    Get
      Return mIsDisposed
    End Get
  End Property

  ''' <summary>
  ''' FieldMap, TableMap, ExecLayer and DataEngine forward to the engine field, so they fail once
  ''' Dispose has cleared it.
  ''' </summary>
  Public ReadOnly Property FieldMap As mdFieldmap.FieldMap
    <DebuggerStepThrough()> Get
      Return moDataEngine.FieldMap
    End Get
  End Property

  Public ReadOnly Property TableMap As mdFieldmap.TableMap
    <DebuggerStepThrough()> Get
      Return moDataEngine.TableMap
    End Get
  End Property

  Public ReadOnly Property ExecLayer As clExecLayer
    <DebuggerStepThrough()> Get
      Return moDataEngine.ExecLayer
    End Get
  End Property

  Public ReadOnly Property DataEngine As clDataEngine
    <DebuggerStepThrough()> Get
      Return moDataEngine
    End Get
  End Property

  ''' <summary>
  ''' When True, Dispose leaves the data engine undisposed, so an engine used by other blocks keeps
  ''' working after this block is disposed.
  ''' </summary>
  Protected Friend IsSharedConnection As Boolean = False

  <DebuggerStepThrough()>
  Public Function GetDataEngine() As clDataEngine
    Return moDataEngine
  End Function

  Public ReadOnly Property Cache As clCache
    <DebuggerStepThrough> Get
      Return moCache
    End Get
  End Property

  Friend Property CurrentTransactionInfo As Object
#End Region

  ''' <summary>
  ''' Starts at 0 and is incremented before use, so the first block gets instance number 1.
  ''' </summary>
  Private Shared gmnNextDataBlockId As Integer = 0

  ''' <summary>
  ''' Engine and cache come from the caller. Whether the engine is disposed together with the block
  ''' depends on IsSharedConnection, which defaults to False.
  ''' </summary>
  Public Sub New(oDataEngine As clDataEngine, oCache As clCache, strCreator As String)
    mnDataBlockInstanceId = Threading.Interlocked.Increment(gmnNextDataBlockId)
    moDataEngine = oDataEngine
    moCache = oCache
    Creator = strCreator
  End Sub

  ''' <summary>
  ''' Declared WithEvents so moCache_CacheChanged is attached to the cache's CacheChanged event;
  ''' Dispose sets it to Nothing, which detaches that handler.
  ''' </summary>
  Private WithEvents moCache As clCache

  ''' <summary>
  ''' Exposes the dictionary itself, so callers can add or remove rows directly and bypass the
  ''' AutoQueryData and requery logic of GetRow.
  ''' </summary>
  Public ReadOnly Property Rows As clRowsDictionary
    Get
      Return moRows
    End Get
  End Property

  ''' <summary>
  ''' The dummy table returns the dummy row without touching the dictionary. Otherwise GetOrAdd
  ''' creates a new row for a table seen for the first time. A row in enEmpty status, whether new or
  ''' reset by the cache handler, is queried when AutoQueryData is set. Because rows are keyed by
  ''' table, the block holds at most one record per table at a time.
  ''' </summary>
  Public Function GetRow(oTable As mdFieldmap.TableMap.Entry,
                         Optional bWithCalculatedFields As Boolean = False) As clRowData
    If oTable Is DummyTable() Then
      Return DummyRow()
    End If
    Dim found As clRowData = moRows.GetOrAdd(oTable, Function() New clRowData(oTable))
    If AutoQueryData AndAlso found.Status = clRowData.enRowStatus.enEmpty Then
      RequeryRow(found, bWithCalculatedFields)
    End If
    Return found
  End Function

  ''' <summary>
  ''' Empty input returns Nothing. A name longer than two characters is treated as an alias and
  ''' searched only among rows already loaded: there is no query, bWithCalculatedFields is unused,
  ''' and Nothing comes back when no loaded row carries that alias. Shorter ids go through TableMap
  ''' and the table overload, which may query, so "10" resolves to a table entry while "MAIN" would
  ''' be matched as an alias.
  ''' </summary>
  Public Function GetRow(strTableIdOrAlias As String,
                         Optional bWithCalculatedFields As Boolean = False) As clRowData
    If IsEmpty(strTableIdOrAlias) Then
      Return Nothing
    ElseIf strTableIdOrAlias.Length() > 2 Then
      Return moRows.Values.Where(Function(oRow) clAlias.TryGetAliasFromTable(oRow.Table) = New clAlias(strTableIdOrAlias).Value).FirstOrDefault
    End If
    Return GetRow(TableMap.Item(strTableIdOrAlias), bWithCalculatedFields)
  End Function

  Public Function GetRow(strKey As String, strOwner As String, strTableId As String, bForceRequery As Boolean,
                          Optional bWithCalculatedFields As Boolean = False) As clRowData
    ' Builds an identifier from key, owner and table id and uses the identifier overload, so
    ' bForceRequery and prefetched rows behave as they do there.
    Return GetRow(New clRowIdentifier(strKey, strOwner, strTableId), bForceRequery, bWithCalculatedFields)
  End Function

  ''' <summary>
  ''' Reuses the single row object of the identifier's table, so callers holding that object see it
  ''' switch to the requested record. If the loaded row identifies another record, a matching
  ''' prefetched row is copied into it and returned without a query. Otherwise the row is re-pointed
  ''' and queried when the identifier differs, bForceRequery is set or the row is still enEmpty. An
  ''' identifier without a key only clears the row data, and Nothing passed in returns Nothing.
  ''' </summary>
  Public Function GetRow(oIdentifier As clRowIdentifier,
                         Optional bForceRequery As Boolean = False,
                         Optional bWithCalculatedFields As Boolean = False) As clRowData
    If oIdentifier Is Nothing Then
      Return Nothing
    End If

    Dim oRow As clRowData = Nothing
    Dim bIsDifferent As Boolean = True
    ' GetOrAdd receives a ready-made value, so a new clRowData is constructed on every call even
    ' when the table already has a row; the new object is stored only when the table was missing.
    oRow = moRows.GetOrAdd(oIdentifier.Table, New clRowData(oIdentifier))
    bIsDifferent = Not oRow.Identifier.Compare(oIdentifier)
    ' Prefetched rows are consulted only when switching to another record; a row that already
    ' points at oIdentifier is refreshed from the database by the branch below if forced or empty.
    If bIsDifferent AndAlso PrefetchedRows IsNot Nothing Then
      Dim prefetchedRow = PrefetchedRows.Find(Function(x) x.Identifier = oIdentifier)
      If prefetchedRow IsNot Nothing Then
        ' The prefetched object itself is not stored in the dictionary; its data goes into the
        ' existing row through CopyTo, and that row is returned.
        prefetchedRow.CopyTo(oRow)
        Return oRow
      End If
    End If

    If bIsDifferent OrElse bForceRequery OrElse
       oRow.Status = clRowData.enRowStatus.enEmpty Then
      ' The identifier is replaced before the query because QueryRow builds its select from
      ' oRow.Identifier.
      oRow.Identifier = oIdentifier
      If oIdentifier.Key IsNot Nothing Then
        Return RequeryRow(oRow, bWithCalculatedFields)
      Else
        oRow.ClearData()
      End If
    End If
    Return oRow
  End Function

  ''' <summary>
  ''' When an alias is given and the row does not already carry an alias identifier, the identifier
  ''' is wrapped so that alias lookups through GetRow(string) can find it. The row then replaces
  ''' whatever row is stored under its table key, so any earlier record of that table leaves the
  ''' block.
  ''' </summary>
  Public Overridable Sub SetRow(oRow As clRowData,
                                Optional strAlias As String = Nothing)
    If strAlias IsNot Nothing AndAlso TypeOf oRow.Identifier IsNot clRowIdentifierWithAlias Then
      oRow.Identifier = New clRowIdentifierWithAlias(oRow, strAlias)
    End If
    moRows.AddOrSet(oRow.Table, oRow)
  End Sub

  ''' <summary>
  ''' Removes by table only, so whatever record is loaded for that table is removed, even if it is
  ''' not the one oRI names; a table without a row is ignored.
  ''' </summary>
  Public Sub RemoveRow(oRI As clRowIdentifier)
    Rows.Remove(oRI.Table)
  End Sub

  ''' <summary>
  ''' The dictionary indexer throws KeyNotFoundException when no row is loaded for the table, so
  ''' callers must have loaded or set a row first.
  ''' </summary>
  Friend Function CloneRowForAddNew(oTable As mdFieldmap.TableMap.Entry) As clRowData
    Return Rows(oTable).CloneRowForAddNew(DataEngine)
  End Function

  ''' <summary>
  ''' Never queries. Returns True only when a row for the table is loaded, has left the enEmpty
  ''' status and identifies the same record as oIdentifier.
  ''' </summary>
  Public Function IsRow(oIdentifier As clRowIdentifier) As Boolean
    ' Get the row if it is currently loaded
    Dim bIsRow As clRowData = Nothing
    If Not moRows.TryGetValue(oIdentifier.Table, bIsRow) Then
      Return False
    Else
      ' Check if the row correctly loaded and identified
      Return bIsRow.Status <> clRowData.enRowStatus.enEmpty AndAlso
             bIsRow.Identifier.Compare(oIdentifier)
    End If
  End Function

  ''' <summary>
  ''' Shared path for GetRow: the dummy table gets no database query, and every other row goes
  ''' through the overridable QueryRow, so derived blocks can change how rows are loaded.
  ''' </summary>
  Private Function RequeryRow(oRow As clRowData,
                              bWithCalculatedFields As Boolean) As clRowData
    If oRow.Table.Equals(DummyTable()) Then
      Return oRow
    End If
    Return QueryRow(oRow, bWithCalculatedFields)
  End Function


  ''' <summary>
  '''   Performs a data query and returns the according data set.
  ''' </summary>
  ''' <param name="oRI"></param>
  ''' <param name="bWithcalculatedFields">Include calculated fields in the query data set </param>
  ''' <returns></returns>
  Public Function QueryRow(oRI As clRowIdentifier, Optional bWithcalculatedFields As Boolean = False) _
    As clRowData
    ' A matching prefetched row is returned as the same object, unlike the row overload, which
    ' copies into the caller's row; edits to the result therefore change the prefetched entry.
    ' PrefetchedRows?.Count yields Nothing when the list is Nothing, and If treats that as False.
    ' Without a match, a new row is queried and is not stored in the block.
    If PrefetchedRows?.Count > 0 Then
      Dim prefetchedRow = PrefetchedRows.Find(Function(x) x.Identifier = oRI)
      If prefetchedRow IsNot Nothing Then
        Return prefetchedRow
      End If
    End If
    Return QueryRow(New clRowData(oRI), bWithcalculatedFields)
  End Function


  ''' <summary>
  '''   Performs a data query and returns the according data set.
  ''' </summary>
  ''' <param name="oRow"></param>
  ''' <param name="bWithCalculatedFields">Include calculated fields in the query data set </param>
  ''' <param name="arrAdditionalFields"></param>
  ''' <returns></returns>
  Public Overridable Function QueryRow(oRow As clRowData, bWithCalculatedFields As Boolean,
                                       Optional arrAdditionalFields As IEnumerable(Of mdFieldmap.FieldMap.Entry) = Nothing) _
    As clRowData
    ' Columns are read strictly by position: each field of Table.Fields takes the next reader
    ' column, calculated fields are skipped and dropped from the row unless requested, and
    ' arrAdditionalFields follow. The select from SQLFullSelect must list its columns in that same
    ' order. Example: fields A, Calc, B without calculated fields read column 0 into A and column
    ' 1 into B, and Calc is removed. A prefetched match is copied in and returned before any of
    ' this.
    Dim reader As Common.DbDataReader = Nothing

    If PrefetchedRows?.Count > 0 Then
      Dim prefetchedRow = PrefetchedRows.Find(Function(x) x.Identifier = oRow.Identifier)
      If prefetchedRow IsNot Nothing Then
        prefetchedRow.CopyTo(oRow)
        Return oRow
      End If
    End If


    ' delete old data like sub rows etc.
    oRow.SubRows.Clear()
    ' Sub rows and previous query data are discarded before loading, so nothing from the record
    ' this row showed before carries over into the new one.
    oRow.RemoveQueryData()

    ' An identifier without a key leaves reader as Nothing, so the Else branch below marks the row
    ' as cleared, enPreparedForAdding and partial; this is how a new record starts out.
    If oRow IsNot Nothing AndAlso Not oRow.Identifier.IsEmpty() Then
      ' CommandBehavior.SequentialAccess requires columns to be read in ascending order, which the
      ' single increasing index i guarantees.
      reader = ExecLayer.ExecuteDataReader(oRow.Table.SQLFullSelect(Me, oRow.Identifier, bWithCalculatedFields,
                                                                    arrAdditionalFields),
                                           Nothing, Nothing, True, True, 10, CommandBehavior.SequentialAccess)
      'MUST NOT move this into the try block since the compiler can then not determine if it is assigned or not
    End If

    Try
      Dim i As Integer = 0

      ' HasRows decides the outcome: with rows, the record becomes ready and fully filled; without
      ' them, the row is prepared for adding.
      If reader IsNot Nothing _
         AndAlso reader.HasRows Then
        If reader.Read Then
          With oRow
            For Each oField As mdFieldmap.FieldMap.Entry In .Table.Fields
              If oField.IsCalculatedField AndAlso
                 Not bWithCalculatedFields Then
                If .Fields.Contains(oField) Then
                  .RemoveField(oField)
                End If
              Else
                .SetFieldDataFromDb(oField, reader(i))
                i += 1
              End If
            Next
          End With
        End If

        ' Additional fields continue the column index after the table's own fields, matching the
        ' order in which SQLFullSelect was given them.
        If arrAdditionalFields IsNot Nothing Then
          For Each oField As mdFieldmap.FieldMap.Entry In arrAdditionalFields
            oRow.SetFieldDataFromDb(oField, reader(i))
            i += 1
          Next
        End If

        oRow.Status = clRowData.enRowStatus.enReady
        oRow.FillStyle = clRowData.enRowFillStyle.enFull
      Else
        oRow.ClearData()
        oRow.Status = clRowData.enRowStatus.enPreparedForAdding
        oRow.FillStyle = clRowData.enRowFillStyle.enPartial
      End If
    Catch ex As Exception

    Finally
      ' The reader is closed in Finally even when reading fails. Exceptions from reading end in
      ' the empty Catch, and the row keeps whatever was set before the failure.
      If reader IsNot Nothing Then
        reader.Close()
      End If
    End Try

    ' RemoveQueryData before the load and SetQueryData after it bracket every query path except
    ' the prefetched one; SaveForms calls the same pair after saving.
    oRow.SetQueryData()

    Return oRow
  End Function

  ''' <summary>
  ''' Nothing passed in gives Nothing, and a single identifier uses QueryRow, which can return a
  ''' prefetched row; otherwise prefetched rows are not used. Empty identifiers are dropped, and the
  ''' rest are grouped by table and chunk, with one select per group. The result lists found rows in
  ''' reader order, followed by each group's missing keys as rows prepared for adding, so it does
  ''' not follow the input order. No row is stored in the block.
  ''' </summary>
  Public Function QueryRows(arrIdentifier() As clRowIdentifier,
                            Optional bWithCalculatedFields As Boolean = False) As clRowData()
    If arrIdentifier Is Nothing Then
      Return Nothing
    ElseIf arrIdentifier.Length = 1 Then
      Return {QueryRow(arrIdentifier(0), bWithCalculatedFields)}
    End If
    Dim result As New List(Of clRowData)
    Dim nCounter As Integer = 0

    ' The counter runs across all identifiers and is divided by 500, so each table-and-chunk group
    ' holds at most 500 identifiers, which bounds the key list of each select. For example, 1200
    ' identifiers of one table give three groups.
    For Each idGroup In arrIdentifier.
      Where(Function(ri) Not ri.IsEmpty()).
      GroupBy(Function(ri) New With {Key .Table = ri.Table, Key .Chunk = Inc(nCounter, 1) \ 500},
              Function(a, b) New With {Key .Table = a.Table, Key .Chunk = a.Chunk, Key .Rows = b})

      ' A copy of the group's keys. Each key returned by the reader is removed, so the keys left
      ' afterwards are those without a database record.
      Dim queryKeys = idGroup.Rows.ToList()
      Dim reader = ExecLayer.ExecuteDataReader(idGroup.Table.SQLFullSelect(Me, idGroup.Rows.Select(Function(ri) ri).ToArray(), bWithCalculatedFields, Nothing),
                                               Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
      ' The field list given to the row constructor follows the same calculated-field switch as
      ' the select, since clRowData reads the reader's columns against it.
      Dim fields = If(bWithCalculatedFields, idGroup.Table.Fields, idGroup.Table.NormalFields())
      Try
        If reader IsNot Nothing AndAlso reader.HasRows Then
          Do While reader.Read
            Dim row As New clRowData(fields, reader) With
                                    {.FillStyle = clRowData.enRowFillStyle.enFull}
            result.Add(row)
            queryKeys.Remove(row.Identifier)
          Loop
        End If
        ' Missing records come back as cleared rows prepared for adding, as QueryRow does for an
        ' unknown key.
        For Each ident In queryKeys
          Dim oEmptyRow As New clRowData(ident)
          oEmptyRow.ClearData()
          oEmptyRow.Status = clRowData.enRowStatus.enPreparedForAdding
          oEmptyRow.FillStyle = clRowData.enRowFillStyle.enPartial
          result.Add(oEmptyRow)
        Next
      Catch ex As Exception
      Finally
        ' Each chunk's reader is closed before the next chunk runs. An exception inside one chunk
        ' ends only that chunk, and rows already added stay in the result.
        If reader IsNot Nothing Then
          reader.Close()
        End If
      End Try
    Next
    Return result.ToArray()
  End Function

#Region "Autocounter-Support"
  ''' <summary>
  ''' Throws for tables of the three owner types checked below. Otherwise it builds a row prepared
  ''' for adding, whose key comes from SetAutoCounterKey and whose owner is strOwner or the table's
  ''' default owner. The row is only returned, not stored in the block; callers place it with SetRow
  ''' when needed.
  ''' </summary>
  Public Overridable Function GetNewRowWithAutocounter(oTable As mdFieldmap.TableMap.Entry,
                                                       Optional strOwner As String = Nothing) As clRowData
    If oTable.OwnerType = enOwnerType.enOwnerProdukt Then
      Throw New MimevelException("Funktioniert derzeit nicht mit Produkttabellen")
    ElseIf oTable.OwnerType = enOwnerType.enOwnerMandator Then
      Throw New MimevelException("Funktioniert derzeit nicht mit Mandatortabellen")
    ElseIf oTable.OwnerType = enOwnerType.enOwnerMandant Then
      Throw New MimevelException("Funktioniert derzeit nicht mit Mandantentabellen")
    End If

    Dim oRow As New clRowData(oTable) With {.Status = clRowData.enRowStatus.enPreparedForAdding}
    oRow.SetAutoCounterKey(oTable, Me)
    If strOwner IsNot Nothing Then
      oRow.Owner = strOwner
    Else
      oRow.Owner = oTable.DefaultOwner()
    End If

    Return oRow
  End Function

#End Region

#Region " FieldData access "
  ''' <summary>
  '''   Returns field data from this
  ''' </summary>
  ''' <param name="strFieldID">ID of the field that should be accessed</param>
  Default Public ReadOnly Property FieldData(strFieldID As String) As clRowData.clFieldData
    Get
      ' clFieldWithAlias.Parse turns the id into a field entry. If it yields no field, the
      ' property returns Nothing, so callers that read .Value on the result get a
      ' NullReferenceException, which GetFieldData and GetFieldDataExt catch.
      Dim res As clRowData.clFieldData
      Dim oFieldWithAlias As clFieldWithAlias = clFieldWithAlias.Parse(strFieldID)

      If oFieldWithAlias IsNot Nothing AndAlso oFieldWithAlias.Field IsNot Nothing Then
        res = FieldData(oFieldWithAlias.Field)
      Else
        res = Nothing
      End If

      Return res
    End Get
  End Property

  ''' <summary>
  '''   Returns field data from this
  ''' </summary>
  ''' <param name="oField">Field that should be accessed</param>
  Default Public ReadOnly Property FieldData(oField As mdFieldmap.FieldMap.Entry) As clRowData.clFieldData
    Get
      ' Goes through GetRow(table), so reading a field may first query its table's row. A
      ' calculated field missing from the row is fetched with its own single-value query for the
      ' row identifier; a string result is passed through Decode, and the value is stored in the
      ' row so later reads skip the query. Ordinary fields are read from the row as they are.
      Dim oRow As clRowData = GetRow(oField.Table, False)

      Dim res As clRowData.clFieldData
      If oField.IsCalculatedField Then
        If Not oRow.Fields.Contains(oField) Then
          Dim sqlSelect As New clSQLQueryNew(enSqlFlags.None)
          sqlSelect.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRow.Identifier))
          sqlSelect.Fields.Add(oField)
          Dim queryResult = DataEngine.GetValueFromQuery(sqlSelect.GetSQL(), False, Nothing, True)
          If TypeOf queryResult Is String Then
            queryResult = Decode(CStr(queryResult))
          End If
          oRow.SetFieldData(New clRowData.clFieldData(oField, queryResult))
        End If
        res = oRow.FieldData(oField)
      Else
        res = oRow.FieldData(oField)
      End If

      Return res
    End Get
  End Property


  ''' <summary>
  ''' Tolerant read used as the FetchData callback of FillControlDataSimple. Ids made of TID, a
  ''' two-character table id, one separator and a property spec address properties:
  ''' "TID20#property~Name" gives table "20" and property "Name". The property is looked up first
  ''' among prefetched properties for that table's loaded row, otherwise through clProperty for
  ''' today's date. Other TID ids, a missing property or any exception yield Nothing; ordinary field
  ''' ids return formatted text.
  ''' </summary>
  Public Function GetFormattedFieldDataSave(strFieldID As String) As String
    Try
      If strFieldID.StartsWith("TID") Then
        ' The length check requires at least one character after a six-character prefix such as
        ' "TID20#".
        If strFieldID.Length > 6 Then
          Dim strTableID As String = strFieldID.Substring(3, 2)
          Dim strProperty As String = strFieldID.Substring(6)
          ' The Rows indexer needs the table's row to be loaded already; otherwise it throws and
          ' the Catch returns Nothing.
          Dim oRI As clRowIdentifier = Rows(mdGlobals.TableMap(strTableID)).Identifier
          If strProperty.StartsWith("property~") Then
            'first check if the property is perhaps in the prefetched properties of this data block
            Dim oProp As clProperty = Nothing
            If PrefetchedProperties IsNot Nothing Then
              oProp = PrefetchedProperties.Find(Function(oTestProperty) oTestProperty.PropertyName =
                                                                        strProperty.Substring("property~".Length) AndAlso oRI.Equals(
                                                                          oTestProperty.Target))
            End If
            If oProp Is Nothing Then
              oProp = clProperty.GetPropertyByPropertyID(Me, oRI,
                                                         clProperty.GetPropertyIDByPropertyName(Me,
                                                                                                strProperty.Substring(
                                                                                                  "property~".Length),
                                                                                                oRI.TableID, False),
                                                         Date.Today)
            End If
            If oProp IsNot Nothing Then
              Return oProp.Value
            End If
          End If
        End If
        Return Nothing
      End If
      Return FieldData(strFieldID).FormattedText
    Catch ex As Exception
      'MUST SWALLOW THIS EXCEPTION, THE EXISTENCY OF DATA ON USER INPUT CAN NOT
      'BE SELECTED TO FILTER THIS OUT WITHOUT FALLING INTO AN NONDETERMINSTIC DATAREADER MODE
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Unlike GetFormattedFieldDataSave this has no guard: an id that FieldData cannot resolve ends
  ''' in a NullReferenceException for the caller.
  ''' </summary>
  Public Function GetFormattedFieldData(strFieldID As String) As String
    Return FieldData(strFieldID).FormattedText
  End Function

  ''' <summary>
  ''' If the first read throws, the field is set to Nothing through SetFieldData, which loads the
  ''' table's row, and then read again; an exception in that second attempt reaches the caller.
  ''' </summary>
  Public Overridable Function GetFieldData(strFieldID As String) As Object
    Try
      Return FieldData(strFieldID).Value
    Catch ex As Exception
      SetFieldData(strFieldID, Nothing)
      Return FieldData(strFieldID).Value
    End Try
  End Function

  ''' <summary>
  ''' Routes the value to the row of the field's table through GetRow. An enEmpty row is therefore
  ''' queried first, and the value is written on top of the loaded data rather than being
  ''' overwritten by a later query.
  ''' </summary>
  Public Sub SetFieldData(vFieldData As clRowData.clFieldData)
    GetRow(vFieldData.Field.Table, False).SetFieldData(vFieldData)
  End Sub

  Public Sub SetFieldData(strFieldID As String, vData As Object)
    SetFieldData(New clRowData.clFieldData(FieldMap(strFieldID), vData))
  End Sub


  ''' <summary>
  ''' Same set-and-retry on failure as GetFieldData, but returns ValueNotNull.
  ''' </summary>
  Public Function GetFieldDataExt(strFieldID As String) As Object
    Try
      Return FieldData(strFieldID).ValueNotNull
    Catch ex As Exception
      SetFieldData(strFieldID, Nothing)
      Return FieldData(strFieldID).ValueNotNull
    End Try
  End Function


  ''' <summary>
  ''' Accepts a field id or, when the third character is an underscore, a real column name that
  ''' FieldIDbyRealName maps back to a field id; anything else returns Nothing. Unknown ids must
  ''' have at least three characters, because Substring(2, 1) is taken before any length check.
  ''' </summary>
  Public Function GetFieldDataDelegate(ByVal strFieldID As String) As Object
    If FieldMap.ContainsKey(strFieldID) Then
      Return FieldData(strFieldID).ValueNotNull
    Else
      If strFieldID.Substring(2, 1) = "_" Then
        strFieldID = FieldMap.FieldIDbyRealName(strFieldID)
        If IsNotEmpty(strFieldID) Then
          Return FieldData(strFieldID).ValueNotNull
        End If
      End If
      Return Nothing
    End If
  End Function

#End Region
#Region " Handling ID's / Unique ID's "

#Region " Unique ID "
  ''' <summary>
  ''' Resolves the table id through TableMap and uses the identifier overload, discarding the loaded
  ''' row it returns.
  ''' </summary>
  Public Sub SetUniqueID(strKey As String, strOwner As String, strTableID As String)
    SetUniqueID(New clRowIdentifier(strKey, strOwner, TableMap(strTableID)))
  End Sub

  ''' <summary>
  ''' A missing identifier or table does nothing. An empty identifier removes the table's row from
  ''' the block. Otherwise the record is loaded with a forced requery and returned.
  ''' </summary>
  Public Function SetUniqueID(oIdentifier As clRowIdentifier) As clRowData

    If oIdentifier IsNot Nothing AndAlso
       oIdentifier.Table IsNot Nothing Then
      If oIdentifier.IsEmpty Then
        Dim out As clRowData = Nothing
        Rows.TryRemove(oIdentifier.Table, out)
      Else
        Return GetRow(oIdentifier, True)
      End If
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' GetRowIdentifier and the key and owner helpers below all go through GetRow(table), so asking
  ''' for an id may query the table's row while it is still empty.
  ''' </summary>
  Public Function GetRowIdentifier(oTable As mdFieldmap.TableMap.Entry) As clRowIdentifier
    Return GetRow(oTable, False).Identifier
  End Function

  Public Function GetUniqueID(Table As mdFieldmap.TableMap.Entry) As String
    Return GetRowIdentifier(Table).Key
  End Function

  Public Function GetUniqueID(lTableID As String) As String
    Return GetRowIdentifier(TableMap(lTableID)).Key
  End Function

  Public Function GetOwner(Table As mdFieldmap.TableMap.Entry) As String
    Return GetRowIdentifier(Table).Owner
  End Function

  Public Function GetOwner(lTableID As String) As String
    Return GetOwner(TableMap(lTableID))
  End Function
#End Region
#End Region
  ''' <summary>
  ''' The getter reads through the row's default indexer and the setter writes through the row's
  ''' SetFieldData; both first fetch the row with GetRow(table), which may query it.
  ''' </summary>
  Public Property FieldValue(oField As mdFieldmap.FieldMap.Entry) As Object
    Get
      Return GetRow(oField.Table, False)(oField)
    End Get
    Set(value As Object)
      GetRow(oField.Table, False).SetFieldData(oField, value)
    End Set
  End Property

  ''' <summary>
  ''' Walks the control tree. Multi-type and multi-row controls clear themselves, and the listed
  ''' container types are recursed into. Other controls are cleared only when their tag has a "get"
  ''' entry: through Clear when they support it, otherwise by setting Data to Nothing through
  ''' ICustomFormControl.
  ''' </summary>
  Public Sub ClearControls(colControls As Control.ControlCollection)
    For Each oControl As Control In colControls
      If TypeOf oControl Is ucCustomFormMultiTypeControl Then
        CType(oControl, ucCustomFormMultiTypeControl).Clear()
      ElseIf TypeOf oControl Is ucCustomFormSet OrElse
             TypeOf oControl Is ucCustomForm OrElse
             TypeOf oControl Is Panel OrElse
             TypeOf oControl Is GroupBox OrElse
             TypeOf oControl Is SplitContainer Then

        ClearControls(oControl.Controls)
      ElseIf TypeOf oControl Is ucMultiRowControl Then
        CType(oControl, ICustomFormControlClearable).Clear()
      ElseIf TypeOf oControl.Tag Is String AndAlso
             Not String.IsNullOrEmpty(CStr(oControl.Tag)) Then
        Dim oTagHandler As clTagHandler
        If TypeOf oControl Is ICustomFormControl Then
          ' Custom form controls supply their own tag handler; for other controls a handler is
          ' parsed from the Tag string.
          oTagHandler = CType(oControl, ICustomFormControl).Extension.TagHandler()
        Else
          oTagHandler = New clTagHandler(CStr(oControl.Tag))
        End If
        If Not oTagHandler.IsEmpty AndAlso oTagHandler.Exists("get") Then
          If TypeOf oControl Is ICustomFormControlClearable Then
            CType(oControl, ICustomFormControlClearable).Clear()
          Else
            CType(oControl, ICustomFormControl).Data = Nothing
          End If
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Uses the back-office API type and does not commit the next counter value immediately.
  ''' </summary>
  Public Overridable Function GetDefaultKey(strTableID As String, Optional strOwner As String = Nothing) As String
    Return GetDefaultKey(strTableID, strOwner, enAPIType.enBackoffice, False)
  End Function

  ''' <summary>
  ''' A key field of type enAutoCounterXP takes its value from the data engine's counter. Other
  ''' tables need a counter pattern for the table, owner and API type; with a pattern, an empty
  ''' owner falls back to the table's default owner before NextCounter produces the key. Without a
  ''' pattern the result is an empty string, so callers must treat "" as no key.
  ''' </summary>
  Public Overridable Function GetDefaultKey(strTableID As String, strOwner As String, enAPIType As enAPIType,
                                            Optional bCommitNextCounterImmediate As Boolean = False) As String
    Dim strCountKey As String = ""

    Dim oTable As mdFieldmap.TableMap.Entry = mdGlobals.TableMap(strTableID)
    If oTable.KeyField.FieldType = enFieldType.enAutoCounterXP Then
      strCountKey = GetDataEngine.CounterValue(Me, oTable.KeyField)
    Else
      Dim strCounterPattern As String = clCounter.GetCounterPattern(Me, strTableID, strOwner, enAPIType)
      If IsNotEmpty(strCounterPattern) Then
        If (String.IsNullOrEmpty(strOwner)) Then
          strOwner = TableMap(strTableID).DefaultOwner
        End If
        strCountKey = clCounter.NextCounter(Me, strCounterPattern, strTableID, strOwner, bCommitNextCounterImmediate)
      End If
    End If

    Return strCountKey
  End Function

#Region "Form control functions"
  ''' <summary>
  '''   Initiales the population of a set of controls based on the Tags set in the control's definition.
  ''' </summary>
  ''' <param name="colControls">Control Collection that should be filled</param>
  ''' <param name="nMode">Mode for filling, see <see cref="enFillMode">enFillMode</see> for more information</param>
  ''' <param name="oIdentifier">Row Identifier for filling</param>
  ''' <remarks></remarks>
  Public Sub FillControls(ByVal colControls As Control.ControlCollection, Optional ByVal nMode As enFillMode = enFillMode.enFillAll,
                          Optional oIdentifier As clRowIdentifier = Nothing)
    ' search and fill first all category filters
    Dim alFilters As List(Of Control) = FillControls_Int(colControls, nMode, oIdentifier)
    ' Every control is filled once inside FillControls_Int. Category filter controls are filled a
    ' second time here, after the whole tree, so the filter built in FillControlList sees the
    ' value their category control received during the first pass.
    For Each oControl As Control In alFilters
      FillControl(oControl, nMode, oIdentifier)
    Next
  End Sub

  ''' <param name="nMode">Mode for filling, see <see cref="enFillMode">enFillMode</see> for more information</param>
  ''' <remarks></remarks>
  Private Function FillControls_Int(ByVal colControls As Control.ControlCollection, ByVal nMode As enFillMode,
    oIdentifier As clRowIdentifier) As List(Of Control)

    ' Processes one control collection. Category filter controls that have a category control are
    ' collected for the caller. Custom form controls and plain leaves are filled at once,
    ' IFillable controls are deferred to the end of this level, and container types are recursed
    ' into, with their category filters merged into the result.
    Dim oFillables As New List(Of IFillable)
    Dim oCategoryFilters As New List(Of Control)

    For Each oControl As Control In colControls
      ' The category filter check runs before the type dispatch below, so a filter control is also
      ' filled normally during this pass.
      If TypeOf oControl Is ICategoryFilterControl Then
        If CType(oControl, ICategoryFilterControl).CategoryControl IsNot Nothing Then
          oCategoryFilters.Add(oControl)
        End If
      End If

      If TypeOf oControl Is ucCustomFormControl OrElse TypeOf oControl Is ucCustomFormMultiTypeControl Then
        FillControl(oControl, nMode, oIdentifier)
      ElseIf TypeOf oControl Is IFillable Then
        oFillables.Add(CType(oControl, IFillable))
      ElseIf TypeOf oControl Is Panel OrElse
         TypeOf oControl Is GroupBox OrElse
         TypeOf oControl Is SplitContainer OrElse
         TypeOf oControl Is ucGroupBox OrElse
         TypeOf oControl Is ucSplitter OrElse
         TypeOf oControl Is ucTabManager OrElse
         TypeOf oControl Is ucTabManagerPanel OrElse
         TypeOf oControl Is TabControl OrElse
         TypeOf oControl Is TabPage Then
        ' rekursiv durchreichen
        oCategoryFilters.AddRange(FillControls_Int(oControl.Controls, nMode, oIdentifier))
        ' A GroupBox is filled itself after its children, so its own desc or group tag becomes its
        ' caption.
        If TypeOf oControl Is GroupBox Then
          FillControl(oControl, nMode, oIdentifier)
        End If

        If TypeOf oControl Is ucCustomFormGroupBox AndAlso
           IsNotEmpty(oControl.Name) Then
          ' Edit rights are applied from the row for oIdentifier; GetRow returns Nothing when
          ' FillControls was called without an identifier.
          CType(oControl, ucCustomFormGroupBox).ApplyEditRights(GetRow(oIdentifier, False))
        End If
      Else
        FillControl(oControl, nMode, oIdentifier)
      End If
    Next
    ' Deferred IFillable controls first run their own Fill and then the tag-based fill, so tag
    ' data is applied after whatever Fill set up.
    For Each oFillable As IFillable In oFillables
      oFillable.Fill(nMode, oIdentifier)
      FillControl(CType(oFillable, Control), nMode, oIdentifier)
    Next
    Return oCategoryFilters
  End Function

  ''' <summary>
  ''' Only controls with a non-empty string tag, and untagged blob controls, are handled. A tag
  ''' whose "set" entry names a local proxy field is replaced by that field's parameters before use.
  ''' Lists are filled before descriptions and field data, so a combo box already has its entries
  ''' when its selected key is set.
  ''' </summary>
  Private Sub FillControl(ctr As Control, nMode As enFillMode, oIdentifier As clRowIdentifier)
    If (TypeOf ctr.Tag Is String AndAlso
             Not String.IsNullOrEmpty(CStr(ctr.Tag))) _
        OrElse
        (ctr.Tag Is Nothing AndAlso
         TypeOf ctr Is ucBlobControl) Then
      ' We have a tag
      Dim otagHandler As clTagHandler
      ' ICustomFormControl controls supply their own handler; for others the Tag is parsed, and an
      ' untagged blob control gets a handler built from an empty string.
      If TypeOf ctr Is ICustomFormControl Then
        otagHandler = CType(ctr, ICustomFormControl).Extension.TagHandler()
      Else
        otagHandler = New clTagHandler(CStr(ctr.Tag))
      End If
      Dim strGetFieldID As String = otagHandler("set")
      If IsNotEmpty(strGetFieldID) AndAlso
         mdGlobals.FieldMap.ContainsKey(strGetFieldID) AndAlso
         mdGlobals.FieldMap(strGetFieldID).IsLocalProxyField Then
        otagHandler.Tag = mdGlobals.FieldMap(strGetFieldID).Parameters
      End If
      If (otagHandler IsNot Nothing AndAlso Not otagHandler.IsEmpty) OrElse
         (ctr.Tag Is Nothing AndAlso TypeOf ctr Is ucBlobControl) Then
        ' Test if there is any tag set to this controll at all
        If (nMode And enFillMode.enFillLists) <> 0 Then
          FillControlList(ctr, otagHandler, oIdentifier)
        End If
        If (nMode And enFillMode.enFillDesc) <> 0 Then
          FillControlDesc(ctr, otagHandler)
        End If
        If (nMode And enFillMode.enFillFields) <> 0 AndAlso TypeOf ctr Is ICustomFormControl Then
          FillControlData(CType(ctr, ICustomFormControl), otagHandler)
        End If
      End If
    End If
  End Sub

  ''' <summary>
  '''   Performs simple FillControlData logic for standard data types
  ''' </summary>
  ''' <param name="ctr"></param>
  ''' <param name="oTagHandler"></param>
  ''' <param name="FetchData">Metadata value provider</param>
  Public Shared Sub FillControlDataSimple(ctr As ICustomFormControl, oTagHandler As clTagHandler, FetchData As Func(Of String, String))
    ' Shared, so callers can supply their own FetchData, which maps a field id to text. A "get"
    ' entry with two parts whose second part is shorter than five characters binds a checkbox-like
    ' control to one value or bit of a field. Any other "get" entry is a list of fields whose
    ' texts are joined with single spaces.
    Dim arrGet() As String

    arrGet = oTagHandler.ItemValues("get")

    ' Branches for a two-part get. An enum field without a flag lookup gives True when the stored
    ' value equals the part, and "val" compares against the tag's value entry. "bin" or "hex"
    ' shows the number in base 2 or 16, so 255 becomes "FF". Any other part is a bit index: a
    ' stored 10 (binary 1010) with part "1" gives 10 And 2 = 2 (set), and with part "2" gives 10
    ' And 4 = 0.
    If arrGet.Length = 2 AndAlso arrGet(1).Length < 5 Then
      Dim oField As mdFieldmap.FieldMap.Entry = Nothing
      mdGlobals.FieldMap.TryGetValue(arrGet(0), oField)
      If oField IsNot Nothing AndAlso
         oField.HasEnum AndAlso
         Not LookupList.IsFlag(oField.Lookup) Then
        'COMBOBOXIndex
        ctr.Data = (arrGet(1) = FetchData(oField.FieldID))
      ElseIf IsOneOf(arrGet(1).ToLower, "val") Then
        ' Index is compared with the 'value' tag
        ctr.Data = (oTagHandler("value") = FetchData(oField.FieldID))
      ElseIf IsOneOf(arrGet(1).ToLower, "bin", "hex") Then
        'Single flags
        Dim lVal = MakeLong(FetchData(arrGet(0).Trim()))
        ctr.Data = Convert.ToString(lVal, IIf(arrGet(1).EqualsCI("bin"), 2, 16)).ToUpper()
      Else
        ' Index is used
        Dim lVal = MakeLong(FetchData(arrGet(0).Trim()))  'handles 17_n
        ' The shift binds more tightly than And, so this is lVal And (1 << n); Data receives the
        ' masked value, which is non-zero exactly when bit n is set.
        ctr.Data = (lVal And 1 << MakeInt(arrGet(1)))
      End If
    Else
      Dim strData As String = ""
      ' A Static local, built on first use and kept for later calls: it holds the user-name field
      ' ids of the modified, created and verified columns of all tables, plus five fixed ids.
      ' Values of these fields are shown as full user names when that setting is on and the tag
      ' holds only this one get field.
      Static arrBaseDataFields As String() = Nothing
      If arrBaseDataFields Is Nothing Then
        Dim baseDatafields As New List(Of String)
        For Each table In mdGlobals.TableMap.Values
          If table.ContainsModifiedColumns Then baseDatafields.Add(table.ModifiedUserField.FieldID)
          If table.ContainsCreatedColumns Then baseDatafields.Add(table.CreatedUserField.FieldID)
          If table.ContainsVerifiedColumns Then baseDatafields.Add(table.VerifiedUserField.FieldID)
        Next
        baseDatafields.AddRange({"7R805", "7R803", "78804", "78698", "78803"})
        arrBaseDataFields = baseDatafields.ToArray()
      End If
      'get full names for user data fields
      If arrGet.Length = 1 AndAlso
         Settings.DBProps.ShowFullUserName.Value AndAlso
         arrGet(0).Trim.IsAnyOf(arrBaseDataFields) AndAlso
         oTagHandler.Collection.Count = 1 Then
        strData = UserInformation.GetFullUserName(FetchData(arrGet(0).Trim()))
      Else

        ' Each field's text is appended with trailing blanks trimmed and one space added: "Alpha "
        ' then "Beta" gives "Alpha ", then "Alpha Beta ", and the final TrimEnd leaves "Alpha
        ' Beta". A property entry instead replaces strData with the property text, and only when
        ' the control sits in an additional data box.
        For Each strFieldId As String In arrGet
          If strFieldId.StartsWith("property~") Then
            If TypeOf ctr.Extension.Control.Parent Is ucCustomFormAdditionalDataBox Then
              ' The id built here (TID, the main table, "#" and the property spec) is the format
              ' GetFormattedFieldDataSave expects.
              strData = RTrim(FetchData("TID" & CType(ctr.Extension.Control.Parent, ucCustomFormAdditionalDataBox).MainTable & "#" & strFieldId)) ' file property
            End If
          Else
            strData = RTrim(strData & FetchData(strFieldId.Trim())) & " "
          End If
        Next
      End If
      ctr.Data = strData.TrimEnd()
    End If
  End Sub

  ''' <summary>
  ''' Uses the control's own tag handler.
  ''' </summary>
  Public Sub FillControlData(ctr As ICustomFormControl)
    FillControlData(ctr, ctr.Extension.TagHandler)
  End Sub

  ''' <summary>
  ''' Dispatches on control type and tag keyword. Simple controls handle the get, dom, saldo,
  ''' balance and shares tags. Combo boxes, blob controls, file viewers and date fields take their
  ''' key or value from get, and other tagged combinations are traced or logged as unsupported. Any
  ''' exception that escapes the branches is passed to SilentlyIgnoreException, so one failing
  ''' control does not stop the rest of the form fill.
  ''' </summary>
  Public Sub FillControlData(ctr As ICustomFormControl, oTagHandler As clTagHandler)
    Dim arrGet() As String

    Try
      If TypeOf ctr Is TextBox OrElse
         TypeOf ctr Is Label OrElse
         TypeOf ctr Is Button OrElse
         TypeOf ctr Is Label OrElse
         TypeOf ctr Is CheckBox OrElse
         TypeOf ctr Is RadioButton OrElse
         TypeOf ctr Is ucSftDate OrElse
         TypeOf ctr Is ucCodeMax OrElse
         TypeOf ctr Is ucCustomFormMasterDetail OrElse
         TypeOf ctr Is ucCustomFormAddress OrElse
         TypeOf ctr Is ucCustomFormTabDefControl OrElse
         TypeOf ctr Is ucCustomFormTextBox OrElse
         TypeOf ctr Is ucCustomFormLabel OrElse
         TypeOf ctr Is ucRichTextBox OrElse
         TypeOf ctr Is ucCustomFormControl OrElse
         TypeOf ctr Is ucCustomFormMultiTypeControl OrElse
         TypeOf ctr Is ucCustomFormGroupBox OrElse
         TypeOf ctr Is ucCustomFormMultiValueBox OrElse
         TypeOf ctr Is ucCustomFormSlider OrElse
         TypeOf ctr Is ucCustomFormHtmlEditBox Then
        ' Simple controls
        If oTagHandler.Exists("get") Then
          ' A search box reaches this branch only if it also matches one of the listed types; it
          ' receives the raw key text rather than formatted data.
          If TypeOf ctr Is ucSearchBox Then
            Dim strGet As String = oTagHandler("get")
            CType(ctr, ucSearchBox).SetSelectedKey(MakeText(GetFieldData(strGet)), True)
          Else
            ' GetFormattedFieldDataSave is used so that property ids and unreadable fields become
            ' Nothing instead of throwing.
            FillControlDataSimple(ctr, oTagHandler, Function(strFieldID As String) As String
                                                      Return GetFormattedFieldDataSave(strFieldID)
                                                    End Function)
          End If
        ElseIf oTagHandler.Exists("dom") Then
          Try
            ' Three dom forms. If the second part starts with "d", the first part is the field,
            ' the second the function name, and the rest is joined back with commas into a where
            ' string; "-d" does the same and prefixes a minus to a non-empty result. Otherwise the
            ' first part is the function, the second the field, and the rest are field/value pairs
            ' with an optional trailing format.
            arrGet = oTagHandler.ItemValues("dom")
            Dim strFormatSchema As String = ""
            Dim objData As Object
            If arrGet(1).StartsWithCI("d") Then
              objData = clDataEngine.GetDom(Me, arrGet(0), clDataEngine.GetDomFunction(arrGet(1)), String.Join(","c, arrGet, 2, arrGet.Length - 2), Nothing, True, Nothing)
            ElseIf arrGet(1).StartsWithCI("-d") Then
              objData = clDataEngine.GetDom(Me, arrGet(0), clDataEngine.GetDomFunction(arrGet(1).Substring(1)),
                                            String.Join(",", arrGet, 2, arrGet.Length - 2), Nothing, True, Nothing)
              If objData IsNot Nothing AndAlso objData.ToString() <> "" Then objData = String.Concat("-", objData.ToString())
            Else
              Dim colWhere As New Collection
              ' Pairs start at index 2, and a value of exactly five characters is read as a field
              ' id from this block. With parts f, A, k, v, fmt (length 5), the first pass adds k =
              ' v and, since 2 + 3 = 5, takes fmt as the format schema and stops.
              For iCount As Integer = 2 To arrGet.Length - 1 Step 2
                If arrGet(iCount + 1).Length = 5 Then
                  colWhere.Add(New Object() {arrGet(iCount), GetFieldData(arrGet(iCount + 1))})
                Else
                  colWhere.Add(New Object() {arrGet(iCount), arrGet(iCount + 1)})
                End If
                ' If the number of arguments is odd, the last one is the format schema
                If iCount + 3 = arrGet.Length Then
                  strFormatSchema = arrGet(iCount + 2)
                  Exit For
                End If
              Next
              objData = clDataEngine.GetDom(Me, arrGet(1), clDataEngine.GetDomFunction(arrGet(0)), colWhere, Nothing, True, Nothing)
            End If
            ' A separate format entry overrides any format schema taken from the tag parts; the
            ' saldo, balance and shares branches apply the same override.
            If oTagHandler.Exists("format") Then
              strFormatSchema = oTagHandler("format")
            End If
            If strFormatSchema <> "" Then
              ctr.Data = Format(objData, strFormatSchema)
            Else
              ctr.Data = objData
            End If
          Catch ex As Exception
            LogException("Tag dom with the parameters '" & oTagHandler("dom") & " yields invalid result!", ex)
          End Try

        ElseIf oTagHandler.Exists("saldo") Then
          Try
            ' The first part is a sum of saldo keys joined by + and -, such as "12+34-5". A
            ' three-letter second part that matches the Like pattern selects the saldo mode
            ' (default "PRC") and is then blanked, so it is not taken as a format later.
            arrGet = oTagHandler.ItemValues("saldo")
            Dim strLS As String = MakeText(GetFieldData("20000"))
            Dim strFondsGUID As String = MakeText(GetFieldData("20999"))
            Dim dSaldo As Double = 0.0
            Dim strOP As String = "+"
            Dim strCurrent As String = ""
            Dim strFormatSchema As String = ""
            'add modus to get Recondition Currency for Fonds
            Dim strModus As String = "PRC"

            'first check if last value is in ARR 1 and if so, set a standard ModusLS
            If arrGet.Length > 1 Then
              If arrGet(1) Like "[A-Z][A-Z][A-Z]" Then
                strModus = arrGet(1)
                arrGet(1) = ""
              End If
            End If

            'Get the SaldoList for Fonds PRC
            Dim saldoPoints As Dictionary(Of Integer, Decimal) = mdFondsTransactions.GetSaldoList(Me, strFondsGUID, Date.Today, Nothing, strLS, True, strModus)

            'get all "FondGuid Positions with LogicSign
            For Each s As Char In arrGet(0)
              ' Digits collect in strCurrent, and each sign adds the value of the key collected so
              ' far, using the sign that preceded it. With saldos 12 = 100, 34 = 50 and 5 = 20,
              ' "12+34-5" adds +100 at the first sign, +50 at the second and -20 after the loop,
              ' giving 130. A key missing from the list counts as 0; a non-numeric key throws in
              ' CInt and is logged.
              Select Case s
                Case "-"c, "+"c
                  If strCurrent.Length > 0 Then
                    'Get SaldoPoint Value for current Fonds Guid
                    Dim strP As Decimal = 0D
                    saldoPoints.TryGetValue(CInt(strCurrent), strP)

                    'Calculate Mul Values. Neg or Positive
                    dSaldo += IIf(strOP = "-", -1, 1) * strP
                  End If
                  strOP = s
                  strCurrent = ""
                Case Else
                  strCurrent &= s
              End Select
            Next

            'check last value for Calculcation
            If strCurrent.Length > 0 Then
              'Get SaldoPoint Value for current Fonds Guid
              Dim strP As Decimal = 0D
              saldoPoints.TryGetValue(CInt(strCurrent), strP)

              'Calculate Mul Values. Neg or Positive
              dSaldo += IIf(strOP = "-", -1, 1) * strP
            End If

            'Format Output
            If arrGet.Length > 1 AndAlso arrGet(arrGet.GetUpperBound(0)) <> "" Then
              ' The last part, when it is not empty and not the only part, is the format schema,
              ' so a blanked mode part never becomes one.
              strFormatSchema = arrGet(arrGet.GetUpperBound(0))
            End If
            If oTagHandler.Exists("format") Then
              strFormatSchema = oTagHandler("format")
            End If
            If strFormatSchema <> "" Then
              ctr.Data = Format(dSaldo, strFormatSchema)
            Else
              ctr.Data = dSaldo
            End If
          Catch ex As Exception
            LogException("Tag saldo with the parameters '" & oTagHandler("saldo") & " yields invalid result!", ex)
          End Try
        ElseIf oTagHandler.Exists("balance") Then
          Try
            ' Balance and shares read the same two fields of this block as inputs and pass the tag
            ' parts to mdFondsTransactions for today's date; a format entry formats the resulting
            ' number.
            arrGet = oTagHandler.ItemValues("balance")
            Dim arrContraAccount() As String = Nothing
            Dim strLS As String = GetFieldData("20000").ToString()
            Dim strFondsGUID As String = GetFieldData("20999").ToString()
            Dim strFormatSchema As String = ""
            If oTagHandler.Exists("contraaccount") Then
              arrContraAccount = oTagHandler.ItemValues("contraaccount")
            End If
            Dim dBalance As Double = mdFondsTransactions.GetBalance(Me, strFondsGUID, arrGet, Date.Today, Nothing, arrContraAccount, -1, strLS, clContract.enBalanceModus.enAlle, "60005")
            If oTagHandler.Exists("format") Then
              strFormatSchema = oTagHandler("format")
            End If
            If strFormatSchema <> "" Then
              ctr.Data = Format(dBalance, strFormatSchema)
            Else
              ctr.Data = dBalance
            End If
          Catch ex As Exception
            LogException("Tag balance with the parameters '" & oTagHandler("balance") & " yields invalid result!", ex)
          End Try
        ElseIf oTagHandler.Exists("shares") Then
          Try
            arrGet = oTagHandler.ItemValues("shares")
            Dim strLS As String = GetFieldData("20000").ToString()
            Dim strFondsGUID As String = GetFieldData("20999").ToString()
            Dim strFormatSchema As String = ""

            Dim dShares As Double = mdFondsTransactions.GetShares(Me, strFondsGUID, arrGet, Date.Today, Nothing, strLS, clContract.enBalanceModus.enAlle)
            If oTagHandler.Exists("format") Then
              strFormatSchema = oTagHandler("format")
            End If
            If strFormatSchema <> "" Then
              ctr.Data = Format(dShares, strFormatSchema)
            Else
              ctr.Data = dShares
            End If
          Catch ex As Exception
            LogException("Tag shares with the parameters '" & oTagHandler("shares") & " yields invalid result!", ex)
          End Try
        ElseIf Not oTagHandler.Exists("desc", "header", "group", "name", "action") AndAlso
               Not oTagHandler.IsEmpty AndAlso
               (Not oTagHandler.Tag.StartsWith("list,") OrElse
                TypeOf ctr IsNot ucSearchBox AndAlso
                TypeOf ctr IsNot ucSftCombo) Then
          ' Traced unless the tag is empty or only descriptive, or is a "list," tag on a search
          ' box or combo box, which FillControlList handles. AndAlso binds more tightly than
          ' OrElse, so the last condition reads: not a list tag, or neither of those two control
          ' types.
          mdTracer.Trace("Der Tag " & oTagHandler.Tag & " wird von clDataBlock.FillControlData() für den Typ " & TypeName(ctr) & " nicht unterstützt!", "", "")
        End If
      ElseIf TypeOf ctr Is ucSftCombo Then
        ' The stored key is selected in a list that is already filled, which is why FillControl
        ' fills lists first.
        If oTagHandler.Exists("get") Then
          Dim strGet As String = oTagHandler("get")
          CType(ctr, ucSftCombo).SetSelectedKey(MakeText(GetFieldData(strGet)), True)
        End If
      ElseIf TypeOf ctr Is ucCustomFormComboBox Then
        If oTagHandler.Exists("get") Then
          Dim strGet As String = oTagHandler("get")
          CType(ctr, ucCustomFormComboBox).SetSelectedKey(MakeText(GetFieldData(strGet)), True)
        End If
      ElseIf TypeOf ctr Is ucBlobControl Then
        ' With both get and blob entries, the get field supplies the type and the blob field
        ' supplies the bytes.
        If oTagHandler.Exists("get") AndAlso oTagHandler.Exists("blob") Then
          CType(ctr, ucBlobControl).BLOB.SetData(MakeText(GetFieldData(oTagHandler("get"))), CType(GetFieldData(oTagHandler("blob")), Byte()))
        ElseIf IsNotEmpty(CType(ctr, ucBlobControl).TableID) AndAlso IsNotEmpty(CType(ctr, ucBlobControl).DMSTyp) Then
          ' Otherwise the related document is fetched on a background thread. The block's row for
          ' the control's table must be loaded and valid, every control update is marshalled back
          ' through InvokeIfRequired, and a missing file or identifier clears the control. A
          ' failure to read the bytes shows a hint instead of throwing.
          Dim oDataBlock As clDataBlock = Me
          Dim oCtr As ucBlobControl = CType(ctr, ucBlobControl)
          If mdGlobals.TableMap.ContainsKey(oCtr.TableID) Then
            StartInThread(Sub()
                            ' The row is read through the Rows indexer, so the table's row must
                            ' already be loaded in the block when the thread runs.
                            If IsValidIdentifier(oDataBlock.Rows(mdGlobals.TableMap(oCtr.TableID)).Identifier) Then
                              Dim oFile As clFile = clFile.GetRelatedFile(oDataBlock, oDataBlock.Rows(mdGlobals.TableMap(oCtr.TableID)), oCtr.DMSTyp)

                              If oFile IsNot Nothing AndAlso IsNotEmpty(oFile.FileType) Then
                                oCtr.InvokeIfRequired(Sub()
                                                        Try
                                                          oCtr.BLOB.SetData(oFile.FileType, oFile.GetCachedBytes)
                                                        Catch ex As Exception
                                                          ShowHint(_TF("Die Datei ""{0}"" konnte nicht abgerufen werden. Bitte überprüfen Sie die Archivanbindung und die Existenz der Datei im Archivsystem.", FixPath(oFile.File)))
                                                        End Try
                                                      End Sub)
                              Else
                                oCtr.InvokeIfRequired(Sub() oCtr.BLOB.SetData(Nothing, Nothing))
                              End If
                            Else
                              oCtr.InvokeIfRequired(Sub() oCtr.BLOB.SetData(Nothing, Nothing))
                            End If
                          End Sub)
          End If
        End If
      ElseIf TypeOf ctr Is DMS.ucFileViewer Then
        ' With a blob entry the viewer is loaded from the stored bytes, with the get field as
        ' type; otherwise the get field is a file path that is passed through FixPath.
        If oTagHandler.Exists("blob") Then
          CType(ctr, DMS.ucFileViewer).LoadFile(MakeText(GetFieldData(oTagHandler("get"))), CType(GetFieldData(oTagHandler("blob")), Byte()), Drawing2D.SmoothingMode.AntiAlias)
        Else
          CType(ctr, DMS.ucFileViewer).LoadFile(FixPath(MakeText(GetFieldData(oTagHandler("get")))))
        End If
      ElseIf TypeOf ctr Is ucCustomFormDateField Then
        ' Nothing clears the date; any other value is converted and shown as a short date in the
        ' current culture.
        If oTagHandler.Exists("get") Then
          Dim strGet As String = oTagHandler("get")
          Dim oDateField As ucCustomFormDateField = CType(ctr, ucCustomFormDateField)
          Dim oValue As Object = GetFieldData(strGet)
          If oValue Is Nothing Then
            oDateField.Value = Nothing
          Else
            oDateField.Value = MakeDate(oValue).ToShortDateString()
          End If
        End If
      ElseIf Not TypeOf ctr Is PictureBox AndAlso
             Not oTagHandler.Exists("desc", "header", "group", "name", "action") AndAlso
             Not oTagHandler.IsEmpty AndAlso
             oTagHandler.Exists("get") Then
        ' Remaining control types that have a get tag are logged, except picture boxes and
        ' controls with descriptive tags.
        LogError("clDataBlock.FillControlData", "Der Typ " & TypeName(ctr) & " wird von DataEngine.FillControlData() nicht unterstützt!")
      End If
    Catch ex As Exception
      SilentlyIgnoreException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Builds a caption from the first of the desc, header and group entries. Field ids become their
  ''' translated friendly name, header or group; a field with a lookup that is followed by an item
  ''' of at most two characters shows that item's lookup description. Other items appear as a new
  ''' field id marked orange, as an unknown five-character id in red, or as text with underscores
  ''' turned into spaces. ", " separates an item from a preceding non-text item, so fields A and B
  ''' give "Name A, Name B".
  ''' </summary>
  Public Sub FillControlDesc(ctr As Control, oTagHandler As clTagHandler)
    If oTagHandler.Exists("desc", "header", "group") Then
      If TypeOf ctr Is Label OrElse
         TypeOf ctr Is ucCustomFormWindowlessLabel OrElse
         TypeOf ctr Is TextBox OrElse
         TypeOf ctr Is ucCustomFormWindowlessTextBox OrElse
         TypeOf ctr Is CheckBox OrElse
         TypeOf ctr Is RadioButton OrElse
         TypeOf ctr Is GroupBox OrElse
         TypeOf ctr Is Button Then
        ' Find returns the first of the three keywords present, so desc wins over header and
        ' header wins over group.
        Dim strForWhat As String = New List(Of String)(New String() {"desc", "header", "group"}).Find(Function(x) oTagHandler.Exists(x))
        Dim arrDescs() As String = oTagHandler.ItemValues(strForWhat)
        Dim strText As String = ""
        Dim bLastWasFieldAndHasNoLookup As Boolean = False
        For i As Integer = 0 To arrDescs.GetUpperBound(0)
          Dim strDesc As String = arrDescs(i)
          Dim strDescClean As String = strDesc.Trim()
          If bLastWasFieldAndHasNoLookup Then strText &= ", " ' Use ',' to seperate multiple fields if last field was without lookup and the current value is a field too
          bLastWasFieldAndHasNoLookup = True
          If FieldMap.ContainsKey(strDescClean) Then
            Dim oField As mdFieldmap.FieldMap.Entry = FieldMap(strDescClean)
            If oField.HasLookup AndAlso
               i < arrDescs.GetUpperBound(0) AndAlso
               arrDescs(i + 1).Length <= 2 Then
              strText &= LookupList.GetDescription(Me, oField.Lookup, MakeInt(arrDescs(Inc(i, 1))))
            Else
              Select Case strForWhat
                Case "desc"
                  strText &= _T(FieldMap(strDescClean).FriendlyName)
                Case "header"
                  strText &= _T(FieldMap(strDescClean).FriendlyHeader)
                Case "group"
                  strText &= _T(FieldMap(strDescClean).Group)
              End Select
            End If
          Else
            If IsNotEmpty(GetNewFieldID(strDescClean)) Then
              strText &= ("NEU:" & GetNewFieldID(strDescClean))
              ctr.BackColor = Drawing.Color.Orange
            ElseIf strDescClean.Length = 5 AndAlso
                   Not strDesc.Contains("_"c) Then
              strText &= strDescClean & " unbekannt"
              ctr.ForeColor = Drawing.Color.Red
            Else
              ' Plain text resets the separator flag, so the next item is appended without a
              ' comma.
              strText &= strDesc.Replace("_", " ")
              bLastWasFieldAndHasNoLookup = False
            End If
          End If
        Next
        ctr.Text = strText
      Else
        LogError("clDataBlock.FillControlDesc", "Der Typ " & TypeName(ctr) & " wird von DataEngine.FillControlDesc() nicht unterstützt!")
      End If
    ElseIf TypeOf ctr Is ucCustomFormControl Then
      ' Custom form controls without such tags fill their own descriptions.
      CType(ctr, ucCustomFormControl).Fill(enFillMode.enFillDesc)
    End If
  End Sub

  ''' <summary>
  ''' The control must implement ICustomFormControl; its own tag handler is used.
  ''' </summary>
  Public Sub FillControlList(ctr As Control, oIdentifier As clRowIdentifier)
    Dim oCtrl = CType(ctr, ICustomFormControl)
    FillControlList(ctr, oCtrl.Extension.TagHandler(), oIdentifier)
  End Sub

  ''' <summary>
  ''' Only combo, search, multi-type and multi-value controls receive lists. For category filter
  ''' controls, the filter entry is first rebuilt from the category control's value or filter key. A
  ''' data list factory built from the tag then defines the list. Combo-like controls reload only
  ''' when the list timestamp has changed and may add the block's unsaved row; lookups also get an
  ''' edit-entries handler.
  ''' </summary>
  Public Sub FillControlList(ctr As Control, oTagHandler As clTagHandler,
                             oIdentifier As clRowIdentifier)
    If TypeOf ctr Is ucSftCombo OrElse
       TypeOf ctr Is ucSearchBox OrElse
       TypeOf ctr Is ucCustomFormMultiTypeControl OrElse
       TypeOf ctr Is ucCustomFormMultiValueBox Then
      Dim oDLF As clDataListFactory
      If TypeOf ctr Is ICategoryFilterControl Then
        If oTagHandler.Exists("lookup") Then
          If CType(ctr, ICategoryFilterControl).CategoryControl IsNot Nothing Then
            ' The existing filter is read from the control's original Tag each time, not from the
            ' handler, so repeated fills replace the category part instead of appending it again.
            Dim strExistingFilter As String = (New clTagHandler(MakeText(ctr.Tag)))("filter")
            If Not CType(ctr, ICategoryFilterControl).CategoryControl.Extension.GetFieldData().Empty Then
              Dim filter As String = CType(ctr, ICategoryFilterControl).CategoryControl.Extension.GetFieldData().ValueString
              ' Each selected category value becomes one filter term on the fixed field 73806,
              ' joined by "|" and placed after any existing filter and "&". With value "a,b" and
              ' existing filter "X,1", the result is "X,1&73806,a|73806,b".
              oTagHandler("filter") = If(IsNotEmpty(strExistingFilter), strExistingFilter & "&", "") _
                & "73806," & String.Join("|73806,", filter.Split(","))
            ElseIf TypeOf CType(ctr, ICategoryFilterControl).CategoryControl Is ICategoryFilterControl _
              AndAlso IsNotEmpty(CType(CType(ctr, ICategoryFilterControl).CategoryControl, ICategoryFilterControl).FilterKey) Then
              Dim filter As String = CType(CType(ctr, ICategoryFilterControl).CategoryControl, ICategoryFilterControl).FilterKey
              oTagHandler("filter") = If(IsNotEmpty(strExistingFilter), strExistingFilter & "&", "") _
                & "73806," & String.Join("|73806,", filter.Split(","))
            ElseIf IsEmpty(strExistingFilter) Then
              ' With no category value and no original filter, the filter entry is removed, so the
              ' list is not restricted.
              oTagHandler.Collection.Remove("filter")
            Else
              oTagHandler("filter") = strExistingFilter
            End If
          End If
        ElseIf oTagHandler.Exists("list") Then
          If CType(ctr, ICategoryFilterControl).CategoryControl IsNot Nothing Then
            Dim strExistingFilter As String = (New clTagHandler(MakeText(ctr.Tag)))("filter")
            If IsNotEmpty(CType(ctr, ICategoryFilterControl).CategoryFilterFieldID) Then
              If Not CType(ctr, ICategoryFilterControl).CategoryControl.Extension.GetFieldData().Empty Then
                Dim filter As String = CType(ctr, ICategoryFilterControl).CategoryControl.Extension.GetFieldData().ValueString
                ' Same construction as for lookups, but on CategoryFilterFieldID: with field F and
                ' value "a,b", String.Join gives "a|F,b", the prefix adds "F,", and the result is
                ' "F,a|F,b".
                oTagHandler("filter") = If(IsNotEmpty(strExistingFilter), strExistingFilter & "&", "") _
                                        & CType(ctr, ICategoryFilterControl).CategoryFilterFieldID _
                                        & "," _
                                        & String.Join("|" & CType(ctr, ICategoryFilterControl).CategoryFilterFieldID & ",", filter.Split(","))
              ElseIf TypeOf CType(ctr, ICategoryFilterControl).CategoryControl Is ICategoryFilterControl _
                AndAlso IsNotEmpty(CType(CType(ctr, ICategoryFilterControl).CategoryControl, ICategoryFilterControl).FilterKey) Then
                Dim filter As String = CType(CType(ctr, ICategoryFilterControl).CategoryControl, ICategoryFilterControl).FilterKey
                oTagHandler("filter") = If(IsNotEmpty(strExistingFilter), strExistingFilter & "&", "") _
                  & CType(ctr, ICategoryFilterControl).CategoryFilterFieldID _
                  & "," _
                  & String.Join("|" & CType(ctr, ICategoryFilterControl).CategoryFilterFieldID & ",", filter.Split(","))
              ElseIf IsEmpty(strExistingFilter) Then
                oTagHandler.Collection.Remove("filter")
              Else
                oTagHandler("filter") = strExistingFilter
              End If
            End If
          End If
        End If
      End If

      ' The factory reads the possibly updated tag handler, so the category filter set above
      ' becomes part of the list definition.
      oDLF = New clDataListFactory(Me, oTagHandler, oIdentifier, ctr.Name)

      If Not String.IsNullOrEmpty(oDLF.Type) Then
        If TypeOf ctr Is ucSftCombo OrElse
           TypeOf ctr Is ucCustomFormComboBox OrElse
           TypeOf ctr Is ucCustomFormMultiTypeControl Then
          With TryCast(ctr, ucSftCombo.CommonProperties)
            If oDLF.Type = "lookup" Then
              ' Editing the lookup entries refills this list through the same handler and
              ' identifier when the dialog reports a change.
              .EditEntriesDelegate = Sub(sender As Object, args As EventArgs)
                                       If LookupList.ShowEditDialog(oTagHandler("lookup"), CType(ctr.FindForm(), mdGlobals.clFormWrapper)) Then
                                         FillControlList(CType(sender, Control), oTagHandler, oIdentifier)
                                       End If
                                     End Sub
            End If
            Dim data = LookupList.GetList(oDLF)
            ' The list is reloaded only when its timestamp differs from the one stored on the
            ' control at the last load.
            If data.Timestamp <> .Timestamp Then
              ' The first two characters of the list tag name the table. If the block holds a
              ' non-empty row of that table that is prepared for adding and not yet in the list,
              ' the row is added, so a record being created can be selected before it is saved.
              If ListUnsavedRows <> enListUnsavedRowsMode.enNever Then
                Dim strType As String = MakeText(oDLF.TagHandler("list"))
                If strType.Length >= 2 Then
                  Dim strTableID As String = strType.Substring(0, 2)
                  If TableMap.ContainsKey(strTableID) AndAlso
                     Rows.ContainsKey(TableMap(strTableID)) Then
                    Dim oRow As clRowData = Rows(TableMap(strTableID))
                    If Not oRow.IsEmpty() AndAlso
                       oRow.Status = clRowData.enRowStatus.enPreparedForAdding AndAlso
                       Not data.Rows.Contains(oRow) Then
                      data.Rows.Add(oRow)
                    End If
                  End If
                End If
              End If
              .LoadWithArray(data, False, oDLF.HiddenFieldID)
              .Timestamp = oDLF.Timestamp
            End If
          End With
        ElseIf TypeOf ctr Is ucCustomFormMultiValueBox Then
          ' Multi-value boxes keep the factory and load their data themselves; search boxes take
          ' only its SQL.
          CType(ctr, ucCustomFormMultiValueBox).DataListFactory = oDLF
        ElseIf TypeOf ctr Is ucSearchBox Then
          If oDLF.SQL IsNot Nothing Then
            CType(ctr, ucSearchBox).DataQuery = oDLF.SQL
          End If
        End If
      End If
    End If
  End Sub
#End Region

#Region " Form creation / manipulation "
  ''' <summary>
  ''' Collects the rows of every multi-row control in the tree; the children of a multi-row control
  ''' are not searched further.
  ''' </summary>
  Friend Shared Sub GatherMultiRowControlsRows(oCtls As Control.ControlCollection, oRows As List(Of clRowData))
    For Each oControl As Control In oCtls
      If TypeOf oControl Is ucMultiRowControl Then
        oRows.AddRange(DirectCast(oControl, ucMultiRowControl).Rows.Values)
      ElseIf TypeOf oControl Is Control AndAlso
             DirectCast(oControl, Control).Controls.Count > 0 Then
        GatherMultiRowControlsRows(DirectCast(oControl, Control).Controls, oRows)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Collects values from the controls, saving multi-record controls if asked, and writes into this
  ''' block only values whose field id starts with strTableID, or all values when bValuesOfAllTables
  ''' is set. Later values for the same field overwrite earlier ones. Writing goes through
  ''' SetFieldData, so a table's row is loaded before it receives a value.
  ''' </summary>
  Public Sub GatherControlDataForUpdate(frm As Control.ControlCollection, strTableID As String,
                                        bValuesOfAllTables As Boolean, Optional bSaveMultiRecordControls As Boolean = False,
                                        Optional bIgnoreCurrentDataBlockData As Boolean = False,
                                        Optional oSaveSession As clSaveSession = Nothing)
    Dim oValues As New List(Of clRowData.clFieldData)

    GatherControlDataForUpdate(frm, oValues, bSaveMultiRecordControls, Me, bIgnoreCurrentDataBlockData,
                               oSaveSession)

    For Each oVal As clRowData.clFieldData In oValues
      If oVal.FieldID.StartsWith(strTableID) OrElse bValuesOfAllTables Then
        Me.SetFieldData(oVal)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Collect-only variant: multi-record controls are never saved here, and the values are returned
  ''' instead of being written to a block.
  ''' </summary>
  Public Shared Function GatherControlDataForUpdate(frm As Control.ControlCollection,
                                                    Optional ByVal oReferenceDataBlock As clDataBlock = Nothing,
                                                    Optional bIgnoreCurrentDataBlockData As Boolean = False,
                                                    Optional oSaveSession As clSaveSession = Nothing) _
    As List(Of clRowData.clFieldData)
    Dim bSaveMultiRecordControls As Boolean = False
    Dim lReturn As New List(Of clRowData.clFieldData)

    GatherControlDataForUpdate(frm, lReturn, bSaveMultiRecordControls, oReferenceDataBlock, bIgnoreCurrentDataBlockData, oSaveSession)
    Return lReturn
  End Function

  ''' <summary>
  ''' Recursive core of the gather. Custom form controls are validated first, then their set entry
  ''' becomes field values according to control type, and group boxes, tab controls and tab pages
  ''' among them are descended into. Non-custom containers, custom forms, form sets and multi-row
  ''' controls are descended into as well. Values are appended in tree order, which the flag merging
  ''' below depends on, and multi-record controls save themselves during the walk when
  ''' bSaveMultiRecordControls is set.
  ''' </summary>
  Private Shared Sub GatherControlDataForUpdate(frm As Control.ControlCollection,
                                                oValues As List(Of clRowData.clFieldData),
                                                bSaveMultiRecordControls As Boolean,
                                                oReferenceDataBlock As clDataBlock,
                                                Optional bIgnoreCurrentDataBlockData As Boolean = False,
                                                Optional oSaveSession As clSaveSession = Nothing)
    If TypeOf frm.Owner.Tag Is String AndAlso
       InStr(1, CStr(frm.Owner.Tag), constNoSaveTag, CompareMethod.Text) <> 0 Then
      Exit Sub
    End If
    For Each oControl As Control In frm
      If TypeOf oControl Is ICustomFormControl Then
        Dim ctr As ICustomFormControl = CType(oControl, ICustomFormControl)

        If TypeOf ctr Is ICustomFormValidatingControl Then
          Dim vep As enOnOffDefault = CType(ctr, ICustomFormValidatingControl).ValidationErrorPreventsSave
          ' A control left at Default follows the database property, so the same control can block
          ' saving in one database and not in another.
          If vep = enOnOffDefault.Default Then vep = If(Settings.DBProps.ValidationErrorsPreventSave.Value, enOnOffDefault.On, enOnOffDefault.Off)

          If vep = enOnOffDefault.On Then
            Dim strError As String = CType(ctr, ICustomFormValidatingControl).GetValidationError()
            If IsNotEmpty(strError) AndAlso
               FindAncestor(Of frmWizard)(oControl) Is Nothing Then
              ' Inside a wizard form a validation error does not stop the gather; elsewhere the
              ' first error throws, and nothing after it is collected.
              Throw New ControlValidationException(strError)
            End If
          End If
        End If

        If ctr.Extension.TagHandler.Exists("set") Then
          Dim arrSet() As String = ctr.Extension.TagHandler.ItemValues("set")
          Dim strSetFieldID As String = arrSet(0)
          ' Two values are added: the set field receives the MIME type, and the blob entry's field
          ' receives the binary data.
          If TypeOf ctr Is ucBlobControl Then
            oValues.Add(New clRowData.clFieldData(strSetFieldID, CType(ctr, ucBlobControl).BLOB.MimeType))
            oValues.Add(New clRowData.clFieldData(ctr.Extension.TagHandler()("blob"), CType(ctr, ucBlobControl).BLOB.BinaryData))
          ElseIf TypeOf ctr Is ucSftCombo OrElse
                 TypeOf ctr Is ucSearchBox Then
            ' Besides the key, every join of the set field whose owner field id does not end in
            ' "999" also receives the selected row's owner, so key and owner are stored together.
            oValues.Add(New clRowData.clFieldData(strSetFieldID, CStr(ctr.Data)))
            Dim oSelectedRow As clRowData = Nothing
            If TypeOf ctr Is ucSftCombo Then
              oSelectedRow = CType(ctr, ucSftCombo).SelectedRow
            End If
            If TypeOf ctr Is ucSearchBox Then
              oSelectedRow = CType(ctr, ucSearchBox).SelectedRow
            End If
            If oSelectedRow IsNot Nothing AndAlso
               Not String.IsNullOrEmpty(oSelectedRow.Owner) Then
              For Each jm As mdFieldmap.JoinMapEntry In mdGlobals.FieldMap(strSetFieldID).Table.JoinMap
                If jm.Field1 = strSetFieldID AndAlso
                   Not jm.Owner1.EndsWith("999") AndAlso
                   Not String.IsNullOrEmpty(oSelectedRow.Owner) Then
                  oValues.Add(New clRowData.clFieldData(jm.Owner1, oSelectedRow.Owner))
                End If
              Next
            End If
          ElseIf TypeOf ctr Is ucRichTextBox AndAlso ctr.Extension.TagHandler.Exists("plain") Then
            'special handling for the tags for creating a html string and also the plain text from a ucRichTextBox. Add both (set and plain) to the SQL Query
            oValues.Add(New clRowData.clFieldData(strSetFieldID, CType(ctr, ucRichTextBox).Data))
            oValues.Add(New clRowData.clFieldData(ctr.Extension.TagHandler()("plain"), CType(ctr, ucRichTextBox).PlainText))

          ElseIf TypeOf ctr Is ucCustomFormControl AndAlso Not DirectCast(ctr, ucCustomFormControl).Serialize Then
            'Exclude WF Controls wich should not be serialized like HiddenInputs
            AddConstantValues(oValues, DirectCast(ctr, ucCustomForm).ConstantValues, oReferenceDataBlock)
            GatherControlDataForUpdate(CType(ctr, ucCustomForm).ControlsInternal, oValues, bSaveMultiRecordControls, oReferenceDataBlock)
          ElseIf mdGlobals.FieldMap.ContainsKey(strSetFieldID) Then
            Dim strData As String = CStr(ctr.Data)
            Dim oField As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap(strSetFieldID)
            ' A second set part reverses FillControlDataSimple. Enum and val controls add their
            ' value only when checked and are skipped otherwise. bin and hex turn the displayed
            ' number back into decimal, so "FF" as hex gives "255". Any other part is a bit index.
            If arrSet.Length > 1 Then
              If oField.HasEnum AndAlso Not LookupList.IsFlag(oField.Lookup) Then
                If MakeBool(strData) Then
                  strData = arrSet(1)
                Else
                  Continue For
                End If
              ElseIf IsOneOf(arrSet(1).ToLower, "val") Then
                If Not MakeBool(strData) Then
                  Continue For
                Else
                  strData = ctr.Extension.TagHandler()("value")
                End If
              ElseIf IsOneOf(arrSet(1).ToLower, "bin", "hex") Then
                strData = Convert.ToUInt64(strData, IIf(arrSet(1).EqualsCI("bin"), 2, 16)).ToString()
              Else
                'Hier werden Flags wieder zusammengesetzt
                Dim lVal As Long = 1 << MakeInt(arrSet(1))
                ' Several checkboxes bound to bits of one field are merged through the list: an
                ' earlier entry for the field is removed and its value combined. Bit 0 checked
                ' gives "1"; bit 2 checked then finds "1" and gives 1 Or 4 = "5"; bit 2 unchecked
                ' with 5 gives 5 - 4 = "1". The value starts at 0, so only bits bound on the form
                ' end up in it.
                Dim lOldVal As Long = 0
                For iCount As Integer = 0 To oValues.Count - 1
                  If oValues(iCount).FieldID = strSetFieldID Then
                    ' Existing Value, start to work on it
                    lOldVal = oValues(iCount).ValueLong()
                    oValues.RemoveAt(iCount)
                    Exit For
                  End If
                Next
                If MakeBool(strData) Then
                  strData = CStr(lOldVal Or lVal)
                Else
                  strData = CStr(IIf((lOldVal And lVal) <> 0, lOldVal - lVal, lOldVal))
                End If
              End If
            End If
            ' The value is encrypted before it enters the list, so the plain text never reaches
            ' the row.
            If strSetFieldID = "98809" Then     ' Special Password handling
              strData = EncryptPassword(strData)
            End If

            Dim oFieldData As New clRowData.clFieldData(strSetFieldID, strData)

            Dim oFields As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap(strSetFieldID)
            ' Dates whose year is outside the field's MinYear..MaxYear abort the whole gather
            ' with an MimevelException.
            If oFields.FieldType = enFieldType.enDate Then
              If oFieldData.ValueDateNullable.HasValue Then
                If oFieldData.ValueDate.Year < oFields.MinYear OrElse oFieldData.ValueDate.Year > oFields.MaxYear Then
                  Throw (New MimevelException(_TF("Der eingegebene Wert im Feld {0} enthält ein Jahr außerhalb des erlaubten Bereichs von {1} bis {2}", mdGlobals.FieldMap(strSetFieldID).FriendlyHeader, oFields.MinYear, oFields.MaxYear)))
                End If
              End If
            End If

            oValues.Add(oFieldData)
          ElseIf strSetFieldID.StartsWith("property~") Then
            ' Property entries are written at once through clProperty.SetProperty during the
            ' gather rather than collected, so they are stored even if the later row save does not
            ' happen. The target is the reference block's row for the box's main table.
            If TypeOf oControl.Parent Is ucCustomFormAdditionalDataBox Then
              Dim strmainTable As String = CType(oControl.Parent, ucCustomFormAdditionalDataBox).MainTable
              Dim ri As clRowIdentifier = oReferenceDataBlock.Rows(mdGlobals.TableMap(strmainTable)).Identifier
              clProperty.SetProperty(oReferenceDataBlock, ri, strSetFieldID.Substring("property~".Length), Nothing, Nothing, Nothing, ctr.Data)
            End If
          ElseIf strSetFieldID.StartsWith("TID") Then
            ' For "TID20#property~Name", the table id is characters 3 and 4 ("20"), and the
            ' property name starts at index 15, the combined length of "TID20#" and "property~".
            Dim strTableID As String = strSetFieldID.Substring(3, 2)
            Dim ri As clRowIdentifier = oReferenceDataBlock.Rows(mdGlobals.TableMap(strTableID)).Identifier
            clProperty.SetProperty(oReferenceDataBlock, ri, strSetFieldID.Substring("property~".Length + 6), Nothing, Nothing, Nothing, ctr.Data)
          End If
        End If

        If TypeOf oControl Is GroupBox Then
          GatherControlDataForUpdate(oControl.Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
        End If

        If TypeOf oControl Is ucCustomFormTabControl Then
          GatherControlDataForUpdate(oControl.Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
        End If

        If TypeOf oControl Is ucCustomFormTabPage Then
          GatherControlDataForUpdate(oControl.Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
        End If

        ' Multi-row, address and tab-definition controls save themselves here only when the gather
        ' was asked to save multi-record controls, each using the shared save session.
        If bSaveMultiRecordControls AndAlso TypeOf oControl Is ucMultiRowControl Then
          CType(oControl, ucMultiRowControl).Save(oSaveSession)
        End If

        If bSaveMultiRecordControls AndAlso TypeOf oControl Is ucAddress Then
          CType(oControl, ucAddress).Save(bIgnoreCurrentDataBlockData, oSaveSession)
        End If

        If bSaveMultiRecordControls AndAlso TypeOf oControl Is ucTabDefControl Then
          CType(oControl, ucTabDefControl).Save(bIgnoreCurrentDataBlockData, oSaveSession)
        End If
      ElseIf TypeOf oControl Is ucCustomForm Then
        AddConstantValues(oValues, CType(oControl, ucCustomForm).ConstantValues, oReferenceDataBlock)
        GatherControlDataForUpdate(CType(oControl, ucCustomForm).ControlsInternal, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
      ElseIf TypeOf oControl Is ucCustomFormSet Then
        ' Only the form currently shown in a form set is gathered.
        Dim oCustomForm = CType(oControl, ucCustomFormSet).GetCurrentCustomForm
        If oCustomForm IsNot Nothing Then
          GatherControlDataForUpdate(oCustomForm.ControlsInternal, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
        End If
      ElseIf TypeOf oControl Is ucMultiRowControl Then
        ' Child controls of a multi-row control are validated without the wizard exemption used
        ' above; their values are not collected here.
        For Each oFormControl As Control In CType(oControl, ucMultiRowControl).Controls
          If TypeOf oFormControl Is ICustomFormValidatingControl Then
            Dim vep As enOnOffDefault = CType(oFormControl, ICustomFormValidatingControl).ValidationErrorPreventsSave
            If vep = enOnOffDefault.Default Then vep = If(Settings.DBProps.ValidationErrorsPreventSave.Value, enOnOffDefault.On, enOnOffDefault.Off)
            If vep = enOnOffDefault.On Then
              Dim strError As String = CType(oFormControl, ICustomFormValidatingControl).GetValidationError()
              If IsNotEmpty(strError) Then
                Throw New ControlValidationException(strError)
              End If
            End If
          End If
        Next

        If bSaveMultiRecordControls Then
          CType(oControl, ucMultiRowControl).Save(oSaveSession)
        End If
      ElseIf TypeOf oControl Is ContainerControl Then
        ' Other container types are descended into without validation or set handling of their
        ' own.
        GatherControlDataForUpdate(CType(oControl, ContainerControl).Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
      ElseIf TypeOf oControl Is GroupBox Then
        GatherControlDataForUpdate(CType(oControl, GroupBox).Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
      ElseIf TypeOf oControl Is Panel Then
        GatherControlDataForUpdate(CType(oControl, Panel).Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
      ElseIf TypeOf oControl Is TabControl Then
        GatherControlDataForUpdate(CType(oControl, TabControl).Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
      ElseIf TypeOf oControl Is TabPage Then
        GatherControlDataForUpdate(CType(oControl, TabPage).Controls, oValues, bSaveMultiRecordControls, oReferenceDataBlock, False, oSaveSession)
      End If
    Next

  End Sub

  Friend Shared Sub AddConstantValues(oValues As List(Of clRowData.clFieldData), ConstantValues As String, oRefDataBlock As clDataBlock)
    If IsNotEmpty(ConstantValues) Then
      Dim arrConstantFields() As String = ConstantValues.Split("|"c)
      For Each ConstantDesrciptor In arrConstantFields
        Dim arrConstantDesrciptor() As String = ConstantDesrciptor.Split(","c, 2)
        If arrConstantDesrciptor.Length > 1 Then
          Dim strValueSpec As String = arrConstantDesrciptor(1)
          If strValueSpec.Equals("@UID") Then
            oValues.Add(New clRowData.clFieldData(arrConstantDesrciptor(0), Settings.UID))
          ElseIf strValueSpec.StartsWith("@"c) AndAlso
           strValueSpec.Length = 6 AndAlso
           mdGlobals.FieldMap.ContainsKey(strValueSpec.Substring(1, 5)) Then
            If oRefDataBlock IsNot Nothing Then
              oValues.Add(New clRowData.clFieldData(arrConstantDesrciptor(0), oRefDataBlock.GetFieldData(strValueSpec.Substring(1, 5))))
            End If
          Else
            oValues.Add(New clRowData.clFieldData(arrConstantDesrciptor(0), arrConstantDesrciptor(1)))
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Saves one record from the forms. The row is loaded and cloned as a baseline before the forms
  ''' are gathered into this block, so only the row object changes. Extra data is applied last and
  ''' wins. A row prepared for adding is added; otherwise a key change is applied first through
  ''' ChangeRecordID, and then only the difference from the baseline is updated. Returns the saved
  ''' identifier, which differs from oIdentifier when the key changed.
  ''' </summary>
  Public Function SaveForms(oForms As IEnumerable, oIdentifier As clRowIdentifier,
                            Optional arrAdditionalData As IEnumerable(Of clRowData.clFieldData) = Nothing,
                            Optional bIgnoreCurrentDataBlockData As Boolean = False,
                            Optional oSaveSession As clSaveSession = Nothing) _
          As clRowIdentifier
    ' With bIgnoreCurrentDataBlockData the row is requeried, replacing whatever the block held for
    ' this record with the stored state, so earlier unsaved changes in the block are not saved.
    Dim oSaveRow As clRowData = GetRow(oIdentifier, bIgnoreCurrentDataBlockData)
    ' The clone is the baseline: it keeps the values from before the gather for the key comparison
    ' and for the diff.
    Dim oCleanSaveRow As clRowData = oSaveRow.Clone

    If oSaveSession Is Nothing Then
      oSaveSession = New clSaveSession(oIdentifier)
    End If

    Dim pForm As mdGlobals.clFormWrapper = Nothing

    For Each oForm As Control In oForms
      If TypeOf oForm Is ucDataPane.ucDataPaneTab Then
        With CType(oForm, ucDataPane.ucDataPaneTab)
          ' Data pane tabs are gathered only after their child form has been filled, and the first
          ' such form becomes the parent for messages in ShowUpdateNote.
          If .ChildForm.Filled Then
            ' Only values of the record's own table are applied to the block, while multi-record
            ' controls in the tab save themselves during the gather.
            Me.GatherControlDataForUpdate(CType(.ChildForm, Control).Controls, oIdentifier.Table.TableID, False, True, False, oSaveSession)

            If pForm Is Nothing Then
              pForm = CType(CType(.ChildForm, ContainerControl).ParentForm, mdGlobals.clFormWrapper)
            End If
          End If
        End With
      Else
        ' Hier speichern, wenn kein Datanepen UC dazwischen liegt (RISK)
        Me.GatherControlDataForUpdate(oForm.Controls, oIdentifier.Table.TableID, False, True, bIgnoreCurrentDataBlockData, oSaveSession)
      End If
    Next

    If arrAdditionalData IsNot Nothing Then
      For Each oFieldData As clRowData.clFieldData In arrAdditionalData
        oSaveRow.SetFieldData(oFieldData)
      Next
    End If

    ' Nothing is written for the dummy row.
    If Not oSaveRow.Identifier.Compare(DummyRow().Identifier) Then
      If oSaveRow.Status = clRowData.enRowStatus.enPreparedForAdding Then
        clDataEngine.AddNewData(Me, oSaveRow, Nothing, oSaveSession)
      Else
        If oCleanSaveRow.Key <> oSaveRow.Key Then
          oSaveRow = oSaveRow.Clone()
          ' ChangeRecordID moves the record from the baseline's key to the new identifier before
          ' the field update runs.
          clDataEngine.ChangeRecordID(Me, oCleanSaveRow, oSaveRow.Identifier, oSaveSession)
        End If
        ' ShowUpdateNote must run before UpdateData, because it reads the stored record with
        ' QueryRow to compare old and new values; after the update it would read the new values.
        ShowUpdateNote(oSaveRow, pForm)

        clDataEngine.UpdateData(Me, oCleanSaveRow.Diff(oSaveRow, False, False), Nothing, oSaveSession)
      End If
    End If

    ' Query data is reset on the saved row, as after a query.
    oSaveRow.RemoveQueryData()
    oSaveRow.SetQueryData()

    Return oSaveRow.Identifier
  End Function

  ''' <summary>
  '''   Displays the related info after saving a record
  ''' </summary>
  ''' <param name="oRowCurrent">The current row</param>
  ''' <param name="oParentForm">The current form</param>
  Private Sub ShowUpdateNote(oRowCurrent As clRowData, oParentForm As mdGlobals.clFormWrapper)
    ' Shows follow-up information after an update, chosen by table id, and may change related
    ' records. The "B0" branch counts related records that differ and, when certain fields
    ' changed, updates account holders of linked records in one bulk save. The "7C" branch warns
    ' when two related counts differ and, when a field changed, can delete related records after
    ' asking. Both compare against the stored record, so this must run before the update is
    ' written.
    Dim oRowBefore As clRowData
    Dim bPersonenbezogeneDaten As Boolean

    Select Case oRowCurrent.TableID
      Case "B0" 'Adresse
        ' The count queries run only when both B06B0 and B0895 are empty on the saved row.
        If oRowCurrent.FieldData("B06B0").Empty Then
          If oRowCurrent.FieldData("B0895").Empty Then
            ' Counts records whose B0895 holds this key, with B0844 set and B06B0 filled.
            Dim sqlQuery As New clSQLQueryNew(xtbl.AD.Table)
            sqlQuery.Fields.Add(New clSQLQueryNew.clGroupFunctionField("B0000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
            sqlQuery.Where.AddSimplePart("B0895", oRowCurrent.Key)
            sqlQuery.Where.AddSimplePart("B0844", True)
            sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("B06B0"))
            ' The same query object is reused below with its where parts cleared, keeping its
            ' table and count field.
            Dim intCount As Integer = GetDataEngine.GetIntFromQuery(sqlQuery)
            ' Only a positive count shows a message, worded for one record or for several.
            If intCount > 0 Then
              If intCount = 1 Then
                ShowInfo(_TF("Achtung:" & vbCrLf & "Abweichende Adresse bei {0} Verwendung/Rolle gesetzt.", intCount))
              Else
                ShowInfo(_TF("Achtung:" & vbCrLf & "Abweichende Adresse bei {0} Verwendungen/Rollen gesetzt.", intCount))
              End If
            End If
            ' only for natural persons
            If Between(oRowCurrent.FieldData("B0891").ValueInteger, 1, 49) Then
              ' Reuses the count query with new conditions: records whose B06B0 is this key, with
              ' B0895 empty and B0870 different from the saved row.
              sqlQuery.Where.Parts.Clear()
              sqlQuery.Where.AddSimplePart("B06B0", oRowCurrent.Key)
              sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionEmptyOrNull("B0895"))
              sqlQuery.Where.AddSimplePart("B0870", oRowCurrent.FieldData("B0870").ValueString, enClause_Operator.Clause_NotEqual)
              intCount = GetDataEngine.GetIntFromQuery(sqlQuery)
              If intCount > 0 Then
                If intCount = 1 Then
                  ShowInfo(_TF("Achtung:" & vbCrLf & "Abweichender Name der Firma bei {0} Versandadresse gespeichert.", intCount))
                Else
                  ShowInfo(_TF("Achtung:" & vbCrLf & "Abweichender Name der Firma bei {0} Versandadressen gespeichert.", intCount))
                End If
              End If
            End If
          End If
        End If

        'get the prior Values for comparison to the changed values
        oRowBefore = QueryRow(oRowCurrent.Identifier)
        ' The stored record was read just above, before UpdateData writes the new values, so
        ' oRowBefore holds the values from before the edit.
        bPersonenbezogeneDaten = False
        ' A change in any of these four fields sets bPersonenbezogeneDaten, and the comparison
        ' stops at the first difference.
        For Each strChangedField As String In {"B0804", "B0805", "B0870", "B0890"}
          If oRowBefore.FieldData(strChangedField).ValueString() <> oRowCurrent.FieldData(strChangedField).ValueString() Then
            bPersonenbezogeneDaten = True
            Exit For
          End If
        Next
        If bPersonenbezogeneDaten Then
          ' Records of the KV table linked to this record by key and owner are the candidates for
          ' the holder update.
          Dim sqlSelect As New clSQLQueryNew(xtbl.KV.Table)
          sqlSelect.Where.AddSimplePart("B26B0", oRowCurrent.Key)
          sqlSelect.Where.AddSimplePart("B2999", oRowCurrent.Owner)
          Dim data = sqlSelect.GetRowDataList(Me)
          If data.Count > 0 Then
            ' Holder names are first computed without a form; only when they differ is the new
            ' name computed again with the parent form.
            Dim strKontoinhaberBefore As String = clBankAccountLight.GetAccountHolderName(oRowBefore, Nothing)
            Dim strKontoinhaberAfter As String = clBankAccountLight.GetAccountHolderName(oRowCurrent, Nothing)
            'only do something if the accountholder has really changed
            If strKontoinhaberBefore <> strKontoinhaberAfter Then
              'enquired the new accountholder
              strKontoinhaberAfter = clBankAccountLight.GetAccountHolderName(oRowCurrent, oParentForm)

              ' Records are matched without regard to case against the old holder name and its
              ' patched form for the configured SEPA format, so holders stored in either spelling
              ' are updated.
              Dim strKontoinhaberPatched As String = clPaymentSEPA.PatchAccountHolder(clBankAccountLight.GetAccountHolderName(oRowBefore, Nothing), Settings.DBProps.SEPAPaymentFormatVersion)

              'Execute the changes
              Dim oBulk As New clRowObjectsBulk
              Dim intFoundAccountHolder As Integer = 0
              Dim intDifferingAccountHolder As Integer = 0
              For Each oAccount As clRowData In data
                If oAccount.FieldData("B2800").ValueString.IsAnyOfCI(strKontoinhaberBefore, strKontoinhaberPatched) Then
                  intFoundAccountHolder += 1
                  oAccount.SetFieldData("B2800", strKontoinhaberAfter, False)
                  oAccount.SaveBulk(oBulk)
                Else
                  intDifferingAccountHolder += 1
                End If
              Next
              ' Matching records are changed in the bulk and the others only counted; the user
              ' sees both numbers before the bulk is saved.
              If intFoundAccountHolder > 0 OrElse intDifferingAccountHolder > 0 Then
                Dim strInfo As String = String.Empty
                If intFoundAccountHolder = 1 Then
                  strInfo = _TF("Der Kontoinhaber wird bei einer Bankverbindung von " & vbCrLf & """{0}""" & vbCrLf & "auf" & vbCrLf & """{1}""" & vbCrLf & " aktualisiert.", strKontoinhaberBefore, strKontoinhaberAfter)
                ElseIf intFoundAccountHolder > 0 Then
                  strInfo = _TF("Der Kontoinhaber wird bei {2} Bankverbindungen von " & vbCrLf & """{0}""" & vbCrLf & "auf" & vbCrLf & """{1}""" & vbCrLf & " aktualisiert.", strKontoinhaberBefore, strKontoinhaberAfter, intFoundAccountHolder)
                End If
                If intDifferingAccountHolder > 0 Then
                  If strInfo.Length > 0 Then
                    strInfo &= vbCrLf & vbCrLf
                  End If
                  If intDifferingAccountHolder = 1 Then
                    strInfo &= _T("Der Kontoinhaber sollte bei einer Bankverbindung manuell aktualisiert werden.")
                    strInfo &= vbCrLf & _T("Der Kontoinhaber einer Bankverbindung weicht vom originalen Kontoinhaber ab.")
                  Else
                    strInfo &= _TF("Der Kontoinhaber sollte bei {0} Bankverbindungen manuell aktualisiert werden.", intDifferingAccountHolder)
                    strInfo &= vbCrLf & _T("Der Kontoinhaber einiger Bankverbindungen weicht vom originalen Kontoinhaber ab.")
                  End If
                End If

                ShowInfo(_T("Aktualisierung des Kontoinhabers:") & vbCrLf & vbCrLf & strInfo)
                oBulk.Save(Me)
              End If
            End If
          End If
        End If
        ' Runs for every saved "B0" record, whatever the branches above did.
        clAddress.ReportingObligationCheck(Me, oRowCurrent) ' Checks if an existing reporting obligation still exists
      Case "7C" 'Abstimmung
        Dim sqlQuery As New clSQLQueryNew(xtbl.SE.Table)
        sqlQuery.Fields.Add(New clSQLQueryNew.clAdvancedSubqueryField("COUNT ( DISTINCT " & mdGlobals.FieldMap("7H67G").RealFieldName & ")", "SE_TOPCOUNT"))
        sqlQuery.From.AddTable(xtbl.VA.Table, JOIN_TYPE.INNER_JOIN)
        sqlQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowCurrent.Identifier))
        Dim countTOPs As Integer = DataEngine.GetIntFromQuery(sqlQuery)

        Dim sqlQuery2 As New clSQLQueryNew(xtbl.TP.Table)
        sqlQuery2.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7G000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        sqlQuery2.From.AddTable(xtbl.VA.Table, JOIN_TYPE.INNER_JOIN)
        sqlQuery2.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowCurrent.Identifier))
        sqlQuery2.Where.AddSimplePart("7G803", True)
        Dim countAbstimmungsTOP As Integer = DataEngine.GetIntFromQuery(sqlQuery2)
        ' Warns when the distinct count over the joined tables differs from the count of records
        ' with 7G803 set, as long as the first count is not zero.
        If countTOPs > 0 AndAlso countTOPs <> countAbstimmungsTOP Then
          ShowInfo(_T("Achtung:" & vbCrLf &
                      "Es sind nicht für alle abstimmbaren TOP's Stimmen erstellt. " &
                      "Es sollte die Aktion ""Stimmen hinzufügen/aktualisieren"" nochmal ausgeführt werden."))
        End If

        'Get the Admission of Veranstaltung
        Dim sqlQuery3 As New clSQLQueryNew(xtbl.VA.Table)
        sqlQuery3.Fields.Add("7C621")
        sqlQuery3.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowCurrent.Identifier))

        'Get Teilnehmerkreis of current Veranstaltungstermin
        Dim sqlQueryVA_Contingent_Det As New clSQLQueryNew(xtbl.VE.Table)
        sqlQueryVA_Contingent_Det.From.AddTable(xtbl.VA.Table, JOIN_TYPE.INNER_JOIN)
        sqlQueryVA_Contingent_Det.Fields.Add(New clSQLQueryNew.clGroupFunctionField("7D000", clSQLQuery.GROUPFUNC.GROUPFUNC_DOMCount, ""))
        sqlQueryVA_Contingent_Det.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowCurrent.Identifier))

        If Not oRowCurrent.FieldData("7C67D").Empty Then
          sqlQueryVA_Contingent_Det.Where.AddSimplePart("7D000", oRowCurrent.FieldData("7C67D").ValueString, enClause_Operator.Modifier_NOT)
        End If

        Dim cntVA_Contingent_Det As Integer = DataEngine.GetIntFromQuery(sqlQueryVA_Contingent_Det)

        'Value before save
        Dim beforeVeranst As String = DataEngine.GetStrFromQuery(sqlQuery3)
        ' The stored value of 7C621 is read before the update. Only a change while related records
        ' exist leads to the question, and only the option value 1000 deletes.
        If IsNotEmpty(beforeVeranst) Then
          If Not beforeVeranst.Equals(oRowCurrent.FieldData("7C621").ValueString) AndAlso
             cntVA_Contingent_Det > 0 AndAlso
             ShowInfo(Nothing, _T("Produkt der Veranstaltung geändert"), _T("Achtung:" & vbCrLf &
                      "Es sind für diese Veranstaltung schon Teilnehmer hinzugefügt. " &
                      "Da das Produkt geändert wurde, kann sich der Teilnehmerkreis geändert haben, sollen die bisherigen Teilnehmer gelöscht werden ?"),,,
                      {CStr(_Option("Ja - Teilnehmer löschen", 1000)),
                       CStr(_Option("Nein - Teilnehmer beibehalten", 2000))}) = 1000 Then

            'Ja = 1000 - Objekte mit neuem Teilnehmerkreis entfernen
            Dim oBulk As New clRowObjectsBulk
            ' Two delete passes with the same key exclusion: the first takes records with a
            ' non-empty 7D67D, and the second re-reads after the first bulk is saved and takes the
            ' rest.
            Dim sqlQueryVE As New clSQLQueryNew(xtbl.VE.Table)
            sqlQueryVE.From.AddTable(xtbl.VA.Table, JOIN_TYPE.INNER_JOIN)
            sqlQueryVE.Fields.AddRange(xtbl.VE.Table.NormalFields())

            sqlQueryVE.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowCurrent.Identifier))
            sqlQueryVE.Where.Parts.Add(New clSQLQueryNew.clConditionNotEmpty("7D67D"))
            If Not oRowCurrent.FieldData("7C67D").Empty Then
              sqlQueryVE.Where.AddSimplePart("7D000", oRowCurrent.FieldData("7C67D").ValueString, enClause_Operator.Modifier_NOT)
            End If
            For Each row As clRowData In sqlQueryVE.GetRowDataList(Me)
              'only if row has a Value in "7D67D"
              row.DeleteBulk(oBulk)
            Next
            oBulk.Save(Me)

            'delete all Teilnehmerkreis not equal "7D67D" in Table VE
            oBulk = New clRowObjectsBulk
            sqlQueryVE = New clSQLQueryNew(xtbl.VE.Table)
            sqlQueryVE.From.AddTable(xtbl.VA.Table, JOIN_TYPE.INNER_JOIN)
            sqlQueryVE.Fields.AddRange(xtbl.VE.Table.NormalFields())

            sqlQueryVE.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oRowCurrent.Identifier))
            If Not oRowCurrent.FieldData("7C67D").Empty Then
              sqlQueryVE.Where.AddSimplePart("7D000", oRowCurrent.FieldData("7C67D").ValueString, enClause_Operator.Modifier_NOT)
            End If
            For Each row As clRowData In sqlQueryVE.GetRowDataList(Me)
              row.DeleteBulk(oBulk)
            Next
            oBulk.Save(Me)
          End If
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Returns the first record of the table in key order. Each join used for the UI restricts the
  ''' query to the key currently loaded for the joined table, and GetUniqueID may query that table.
  ''' No record or any exception gives Nothing, and an opened reader is closed in Finally.
  ''' </summary>
  Friend Function GetFirstRow(oTable As mdFieldmap.TableMap.Entry) As clRowIdentifier
    Dim oReader As Common.DbDataReader = Nothing
    Dim oKeyField As mdFieldmap.FieldMap.Entry = oTable.KeyField
    Dim oOwnerField As mdFieldmap.FieldMap.Entry = oTable.OwnerField
    Dim oSqlQuery As New clSQLQuery(GetDataEngine)

    oSqlQuery.MaxRecords = 1

    oSqlQuery.AddField(oKeyField)
    oSqlQuery.AddField(oOwnerField)

    oSqlQuery.AddOrderClause(oKeyField)

    ' Für Joinregeln eines  sortierbaren  ucSearchBox Controls die Constraints setzen
    For Each jm As mdFieldmap.JoinMapEntry In oTable.JoinMap
      If jm.UseForUI Then
        oSqlQuery.AddSimpleWhereClause(jm.Field1,
                                       GetUniqueID(jm.Table2))
      End If
    Next

    Try
      oReader = ExecLayer.ExecuteDataReader(oSqlQuery.SQL,
                                            Nothing, Nothing, True, True, -1, CommandBehavior.SequentialAccess)
      Dim oId As New clRowIdentifier

      If Not oReader.Read() Then
        Return Nothing
      End If

      oId.Key = MakeText(oReader(0))
      oId.Owner = MakeText(oReader(1))
      oId.Table = oTable
      Return New clRowIdentifier(oId)
    Catch ex As Exception
      Return Nothing
    Finally
      If oReader IsNot Nothing Then
        oReader.Close()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Identifiers without a table get a plain "ID:" caption, with a marker in debug mode. Other
  ''' captions are cached under the full id, and the list of table ids (B0, 10, and the record's own
  ''' table when different) is passed to the cache with the entry.
  ''' </summary>
  Public Function GetRecordCaption(oIdentifier As clRowIdentifier) As String
    If oIdentifier.Table Is Nothing Then
      Return If(DebugMode(), "NO_TABLE_SET ", "") & "ID: " & oIdentifier?.Key
    End If

    Return moCache.GetCacheEntryOrCreate(Of String)(
      "GetRecordCaption_" & oIdentifier.FullID,
      If(oIdentifier.TableID <> "B0" AndAlso oIdentifier.TableID <> "10",
         {"B0", "10", oIdentifier.TableID},
         {"B0", "10"}),
      Function() GetRecordCaptionInternal(oIdentifier))
  End Function

  ''' <summary>
  ''' Uses a clone of the loaded row when it is the same record; otherwise queries the record with
  ''' calculated fields. The caption is prefix, default list values and suffix, and some tables
  ''' switch oRow to a related row or return a nested caption of a related record. A status whose
  ''' numeric value is not 0 adds the key with a not-found note, or a not-given note when the key is
  ''' empty. Exceptions are logged and returned as an error text.
  ''' </summary>
  Private Function GetRecordCaptionInternal(oIdentifier As clRowIdentifier) As String
    ' Static locals, so these texts are translated on first use and kept for later calls.
    Static strNonDeletedRow As String = _T("  (gelöscht / nicht gefunden)")
    Static strKeyNotCommited As String = _T(" (nicht angegeben)")
    Try
      Dim oRow As clRowData
      If Rows.ContainsKey(oIdentifier.Table) AndAlso Rows(oIdentifier.Table).Identifier = oIdentifier Then
        oRow = Rows(oIdentifier.Table).Clone
      Else
        oRow = QueryRow(oIdentifier, True)
      End If
      Dim strPre As String = String.Empty
      Dim strAdditionalPost As String = IIf(CInt(oRow.Status) <> 0, " " & IIf(IsNotEmpty(oIdentifier.Key), oIdentifier.Key & strNonDeletedRow, strKeyNotCommited), Nothing)
      Select Case oIdentifier.Table.TableID
        Case "10"
          strPre = _T("Kunde ") & oIdentifier.Key & " "
        Case "20"
          ' The prefix shows the record's own key and the value of 20610. oRow is then replaced by
          ' the KU record named by 20610 and 20710, so the list values come from that record.
          strPre = _T("Vertrag ") & oIdentifier.Key & "/" & oIdentifier.Owner & vbCrLf & _T("Kunde ") & oRow.FieldData("20610").Text.Trim() & " "
          oRow = QueryRow(New clRowIdentifier(oRow.FieldData("20610").Text.Trim(), oRow.FieldData("20710").Text.Trim(), xtbl.KU.Table), True)
        Case "50"
          strPre = _T("Vermittler ") & oIdentifier.Key & " "
        Case "13"
          strPre = _T("Interessent ") & oIdentifier.Key & " "
        Case "80"
          strPre = _T("Beteiligung ") & oIdentifier.Key & "/" & oIdentifier.Owner & " " & vbCrLf & _T("Kunde ")
          oRow = QueryRow(New clRowIdentifier(oRow.FieldData("80000").Text.Trim(), oRow.FieldData("80710").Text.Trim(), xtbl.KU.Table), True)
        Case "70"
          ' These tables return at once: key and owner, plus, when the reference field is filled,
          ' a new line with the caption of the referenced record, built recursively through the
          ' cache.
          Return _T("Ereignis ") & oIdentifier.Key & "/" & oIdentifier.Owner & If(IsNotEmpty(oRow.FieldData("70620").Text.Trim()), vbCrLf & GetRecordCaption(New clRowIdentifier(oRow.FieldData("70620").Text.Trim(), oRow.FieldData("70999").Text.Trim(), xtbl.VT.Table)), "")
        Case "72"
          Return _T("Ereignis ") & oIdentifier.Key & "/" & oIdentifier.Owner & If(IsNotEmpty(oRow.FieldData("72610").Text.Trim()), vbCrLf & GetRecordCaption(New clRowIdentifier(oRow.FieldData("72610").Text.Trim(), oRow.FieldData("72999").Text.Trim(), xtbl.KU.Table)), "")
        Case "71"
          Return _T("Ereignis ") & oIdentifier.Key & "/" & oIdentifier.Owner & If(IsNotEmpty(oRow.FieldData("71650").Text.Trim()), vbCrLf & GetRecordCaption(New clRowIdentifier(oRow.FieldData("71650").Text.Trim(), oRow.FieldData("71999").Text.Trim(), xtbl.BE.Table)), "")
        Case "7A"
          Return _T("Ereignis ") & oIdentifier.Key & "/" & oIdentifier.Owner & If(IsNotEmpty(oRow.FieldData("7A613").Text.Trim()), vbCrLf & GetRecordCaption(New clRowIdentifier(oRow.FieldData("7A613").Text.Trim(), oRow.FieldData("7A999").Text.Trim(), xtbl.ID.Table)), "")
        Case "R7"
          ' Reads H0000 from this block's own H0 row, which may query it.
          strPre = _T("Risiko ") & oIdentifier.Key & "/" & oRow.FieldData("R7930").ValueString &
                   IIf(IsEmpty(oRow.FieldData("R7810").ValueString), "", " " & oRow.FieldData("R7810").ValueString) &
                   "/" & Me("H0000").ValueString
        Case "6S"
          strPre = _TF("Übertragung {0}" & vbCrLf & "{1}",
                       GetDomFirst("6U800", {"6U000", oRow.FieldData("6S66U").Text}),
                       GetRecordCaption(New clRowIdentifier(oRow.FieldData("6S610").Text.Trim(), oRow.Owner, xtbl.KU.Table)))
        Case "7T"
          ' The referenced table and key come from two DOMFirst queries; if either is missing, the
          ' record's own key is shown.
          Dim strRefTableID As String = MakeText(GetDomFirst("7T806", {"7T000", oRow.Key}))
          Dim strRefKey As String = MakeText(GetDomFirst("7T805", {"7T000", oRow.Key}))
          If IsNotEmpty(strRefTableID) AndAlso IsNotEmpty(strRefKey) Then
            strPre = _TF("Beschwerde {0}", GetRecordCaption(New clRowIdentifier(strRefKey, oRow.Owner, mdGlobals.TableMap(strRefTableID))))
          Else
            strPre = _TF("Beschwerde {0}", oIdentifier.Key)
          End If
        Case "H0"
          If oRow.FieldData("H0818").ValueString = "SPV" Then
            ' For SPV records, the caption uses the search name of the linked address.
            Dim strCaption As String = New clAddress(Me, oRow.FieldData("H06B0").ValueString).Suchname
            strPre = _T("spv", "Gesellschaft")
            strAdditionalPost = If(IsNotEmpty(strCaption), " - " & strCaption, "")
          Else
            strPre = _T("Mandant ") & oIdentifier.Key & " "
          End If
        Case "7R"
          ' A 7R record whose 7R807 is 7V gets a project-phase caption; other records show key,
          ' text and the caption of the record named by 7R807 to 7R809.
          If oRow.FieldData("7R807").ValueString = "7V" Then
            'Projektphase
            strPre = _T("Projektphase ")
            strAdditionalPost = " - " & oRow.FieldData("7R800").ValueString
          Else
            strPre = _TF("Vorgang {0} {1} {2}",
                         oIdentifier.Key,
                         oRow.FieldData("7R800").ValueString,
                         GetRecordCaption(New clRowIdentifier(oRow.FieldData("7R808").ValueString, oRow.FieldData("7R809").ValueString, oRow.FieldData("7R807").ValueString)))
          End If
        Case "7U"   'Dokumentenanforderung
          strPre = _TF("Angefordertes Dokument {0}",
                       GetRecordCaption(New clRowIdentifier(oRow.FieldData("7U805").ValueString, oRow.FieldData("7U807").ValueString, oRow.FieldData("7U806").ValueString)))
        Case "0Z"
          Return oIdentifier.FullID
        Case "7V"
          strPre = _T("Projekt ")
          strAdditionalPost = " - " & oRow.FieldData("7V800").ValueString
        Case "J1"
          strPre = _T("Vereinbarung ") & oIdentifier.Key & " |  - " & oRow.FieldData("J1811").ValueString
        Case "L0"   'Objekt
          Dim strAssetType As String = _T("lookup|Immo_AssetType|" & oRow.FieldData("L0801").ValueString,
                                          LookupList.GetDescription("Immo_AssetType", oRow.FieldData("L0801").ValueString))
          strPre = _T("Objekt") & " | " & strAssetType & " - "
        Case "K2"
          strPre = _T("Externes Objekt") & " - "
          strAdditionalPost = oRow.FieldData("K2820").ValueString & " | " &
                              oRow.FieldData("K2805").ValueString & " " & oRow.FieldData("K2806").ValueString
        Case "21"
          strPre = _T("Produkt ")
          strAdditionalPost = " - " & oRow.FieldData("21001").ValueString
        Case "S0"
          strPre = _T("riskaction", _T("Maßnahme")) & " - "
        Case "S1"
          strPre = _T("damage", _T("Schadensfall")) & " - "
        Case "S7"
          strPre = _T("tender", _T("Ausschreibung")) & " - "

          ' Suche nach verbundenem oder verweistem Stakeholder
          Dim oSQLSelect = New clSQLQueryNew(xtbl.RT.Table, enSqlFlags.WithNoLock)
          oSQLSelect.From.AddTable(xtbl.RM.Table, JOIN_TYPE.LEFT_JOIN,
                                   New JoinMapEntry("S7", "S0", "S76S0", "S0000", "S7999", "S0999", Nothing, True, False, True, False, False, False))
          oSQLSelect.From.AddTable(xtbl.SO.Table, JOIN_TYPE.LEFT_JOIN,
                                   New JoinMapEntry("S7", "11", "S7611", "11000", "S7999", "11999", Nothing, True, False, True, False, False, False))
          oSQLSelect.From.AddTable(xtbl.AG.Table, JOIN_TYPE.LEFT_JOIN,
                                   New JoinMapEntry("S7", "J1", "S76J1", "J1000", "S7999", "J1999", Nothing, True, False, True, False, False, False))
          oSQLSelect.Fields.AddRange({"S0000", "S0999", "S0800",
                                      "11000", "11999", "116B0", "11930", "11801",
                                      "S7000", "S7999", "S7611", "S76S0",
                                      "J1000", "J1999", "J1813"})

          oSQLSelect.Where.AddSimplePart("S7000", oRow.Key)
          oSQLSelect.Where.AddSimplePart("S7999", oRow.Owner)

          Dim oData As clRowData = oSQLSelect.GetFirstRowData(Me)
          Dim strStakeholderAdditional As String = Nothing

          If IsNotEmpty(oData.FieldData("11801").ValueString) Then
            strStakeholderAdditional = _T("lookup|Immo_StakeholderType|" & oData.FieldData("11801").ValueString,
                                          _T(LookupList.GetDescription("Immo_StakeholderType", oData.FieldData("11801").ValueString)))
          End If
          strAdditionalPost = String.Join(" - ", {
                                            oData.FieldData("S0800").ValueString,
                                            oData.FieldData("11930").ValueString,
                                            strStakeholderAdditional,
                                            oData.FieldData("J1813").ValueString
                                          }.
                                          Where(Function(x) IsNotEmpty(x)))
        Case "11"
          strPre = _T("stakeholder", _T("Kontakt")) & " - "

          'Get Stakeholder Relation type
          Dim oSQLSelect2 = New clSQLQueryNew(xtbl.SO.Table, enSqlFlags.WithNoLock)
          oSQLSelect2.Fields.AddRange({"11000", "11999", "116B0", "11930", "11801"})
          Dim oData2 As clRowData = oSQLSelect2.GetFirstRowData(Me)
          Dim strStakeholderAdditional2 As String = Nothing
          If IsNotEmpty(oData2.FieldData("11801").ValueString) Then
            strStakeholderAdditional2 = _T("lookup|Immo_StakeholderType|" & oData2.FieldData("11801").ValueString,
                                           _T(LookupList.GetDescription("Immo_StakeholderType", oData2.FieldData("11801").ValueString)))
          End If

          strAdditionalPost = String.Join(" - ", {
                                            oData2.FieldData("11930").ValueString,
                                            strStakeholderAdditional2
                                          }.
                                          Where(Function(x) IsNotEmpty(x)))
        Case "I3"
          Dim strTimeseriesType As String = _T("lookup|TimeseriesType|" & oRow.FieldData("I3809").ValueString,
                                               LookupList.GetDescription("TimeseriesType", oRow.FieldData("I3809").ValueString))
          strPre = _T("timeseries_data", _T("Zeitreihenwert")) & " - " & strTimeseriesType
          strAdditionalPost = " | " & oRow.FieldData("I3800").ValueString
        Case Else
          ' Without default list values, the full id becomes the prefix; a non-zero status
          ' replaces the suffix with the not-found note alone.
          If Trim(oRow.GetDefaultListValuesString(Me, False)) = "" Then
            strPre = oIdentifier.FullID
          End If
          If CInt(oRow.Status) <> 0 Then
            strAdditionalPost = strNonDeletedRow
          End If
      End Select
      Return strPre & oRow.GetDefaultListValuesString(Me, True) & strAdditionalPost
    Catch ex As Exception
      LogException("GetRecordCaption", ex)
      Return _TF("Fehler: {0}", ex.Message)
    End Try
  End Function
#End Region

#Region "Cache"
  ''' <summary>
  ''' Cache change notifications reset matching rows to enEmpty, so the next GetRow queries them
  ''' again: a given identifier resets only that record, and Nothing resets every row of the table.
  ''' Rows prepared for adding are left alone, so unsaved input stays. Nothing happens while events
  ''' are suppressed or after Dispose.
  ''' </summary>
  Private Sub moCache_CacheChanged(strTableID As String, oRI As clRowIdentifier) _
    Handles moCache.CacheChanged
    If SuppressCacheEvents OrElse mIsDisposed Then
      Return
    End If

    Dim selectedRows = From r As clRowData In moRows.Values Where r IsNot Nothing AndAlso r.TableID = strTableID
    For Each oRow As clRowData In selectedRows
      If oRow.Status <> clRowData.enRowStatus.enPreparedForAdding Then
        If oRI IsNot Nothing Then
          If oRI = oRow.Identifier Then
            oRow.Status = clRowData.enRowStatus.enEmpty
          End If
        Else
          oRow.Status = clRowData.enRowStatus.enEmpty
        End If
      End If
    Next
  End Sub
#End Region

#Region "Utils"
  ''' <summary>
  ''' True when lValue contains all bits of at least one candidate. enFillAll (7) against
  ''' enFillLists (4) gives 7 And 4 = 4, a match; enFillDesc (2) against enFillDescAndLists (6)
  ''' gives 2, no match. An empty array returns False.
  ''' </summary>
  Public Shared Function FillmodeComparer(lValue As enFillMode, ByVal lPossibleValues As enFillMode()) As Boolean
    For Each lPossibleValue As enFillMode In lPossibleValues
      If (lValue And lPossibleValue) = lPossibleValue Then
        Return True
      End If
    Next
    Return False
  End Function
#End Region

#Region "Dispose"
  Private mIsDisposed As Boolean = False

  ''' <summary>
  ''' The flag is set first, so the cache handler ignores events from here on. The engine is
  ''' disposed only when this block owns its connection, and all references are then cleared, so
  ''' later calls that touch rows or the engine fail. A second call finds the engine already Nothing
  ''' and does not dispose it again; exceptions go to SilentlyIgnoreException.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      mIsDisposed = True
      If Not IsSharedConnection AndAlso moDataEngine IsNot Nothing Then
        moDataEngine.Dispose()
      End If
      moDataEngine = Nothing
      moCache = Nothing
      moRows = Nothing
    Catch ex As Exception
      'swallow all exceptions
      SilentlyIgnoreException(ex)
    End Try
    GC.SuppressFinalize(Me)
  End Sub
#End Region

#Region "Dom"
  ''' <summary>
  ''' The GetDom overloads pass this block to clDataEngine and differ only in how the where
  ''' condition is supplied: none, a Collection, a where string, parameter arrays, a two-dimensional
  ''' array or a row identifier.
  ''' </summary>
  Public Function GetDom(strFieldID As String, lFunction As enDOMFunction) As Object
    Return clDataEngine.GetDom(Me, strFieldID, lFunction, True, Nothing)
  End Function

  Public Function GetDom(strFieldID As String, lFunction As enDOMFunction, clWhere As Collection, Optional oDefault As Object = Nothing) As Object
    Return clDataEngine.GetDom(Me, strFieldID, lFunction, clWhere, oDefault, True, Nothing)
  End Function

  Public Function GetDom(strFieldID As String, lFunction As enDOMFunction, strDomWhere As String, Optional oDefault As Object = Nothing, Optional strSortFieldID As String = Nothing, Optional bThrowErrors As Boolean = False) As Object
    Return clDataEngine.GetDom_int(Me, strFieldID, lFunction, strSortFieldID, strDomWhere, oDefault, bThrowErrors)
  End Function

  ''' <summary>
  ''' Each parameter array is one condition; WhereCollectionFactory turns them into the where
  ''' collection.
  ''' </summary>
  Public Function GetDom(strFieldID As String, lFunction As enDOMFunction, ParamArray vParams()() As String) As Object
    Return clDataEngine.GetDom_int(Me, strFieldID, lFunction, Nothing, clDataEngine.WhereCollectionFactory(vParams), Nothing, True)
  End Function

  ''' <summary> Jede Zeile von arrWhere ist {Feld, Wert[, Operator]} wie die Arrays der ParamArray-Überladung.</summary>
  Public Function GetDom(strFieldID As String, lFunction As enDOMFunction, arrWhere(,) As String) As Object
    ' Turns each row of the two-dimensional array into one inner array and calls the ParamArray
    ' overload, so {{"A","1"},{"B","2"}} becomes the two conditions {"A","1"} and {"B","2"}.
    Return GetDom(strFieldID, lFunction, Enumerable.Range(0, arrWhere.GetLength(0)).Select(Function(i) Enumerable.Range(0, arrWhere.GetLength(1)).Select(Function(j) arrWhere(i, j)).ToArray).ToArray)
  End Function

  ''' <summary>
  ''' Returns the first value of the field under the given conditions; the second overload adds a
  ''' default value and a sort field.
  ''' </summary>
  Public Function GetDomFirst(strFieldID As String, ParamArray vParams()() As String) As Object
    Return clDataEngine.GetDom_int(Me, strFieldID, enDOMFunction.DOMFirst, Nothing, clDataEngine.WhereCollectionFactory(vParams), Nothing, True)
  End Function

  Public Function GetDomFirst(strFieldID As String, oDefault As Object, strSortFieldID As String, ParamArray vParams()() As String) As Object
    Return clDataEngine.GetDom_int(Me, strFieldID, enDOMFunction.DOMFirst, strSortFieldID, clDataEngine.WhereCollectionFactory(vParams), oDefault, True)
  End Function

  Public Function GetDom(strFieldID As String, lFunction As enDOMFunction, oRI As clRowIdentifier,
                         Optional bThrowErrors As Boolean = False) As Object
    Return clDataEngine.GetDom(Me, strFieldID, lFunction, oRI, bThrowErrors)
  End Function

  ''' <summary>
  ''' Evaluates a condition string against this block's current values. A clause containing + or
  ''' &amp; is split there, and every part must hold; otherwise | splits alternatives, and the first
  ''' true one wins; a simple clause has the form "field,value". All AND parts are evaluated even
  ''' after one fails. A clause without a comma shows an error and returns False.
  ''' </summary>
  Friend Function ValidateCondition(strClause As String) As Boolean
    Dim bTestResult As Boolean = False

    If strClause.ContainsAnyOf("+", "&") Then
      ' special handling if "and" or "+" concatenation was used (mixated "and" with ORs are not supported here)
      bTestResult = True
      For Each strCond As String In strClause.Split(New Char() {"+"c, "&"c}, StringSplitOptions.RemoveEmptyEntries)
        If Not ValidateCondition(strCond) Then
          bTestResult = False
        End If
      Next
    ElseIf strClause.Contains("|"c) Then
      For Each strCond As String In strClause.Split("|"c, StringSplitOptions.RemoveEmptyEntries)
        If ValidateCondition(strCond) Then
          Return True
        End If
      Next
    Else
      If strClause.Contains(","c) Then
        Dim arrTmp() As String = strClause.Split(","c, StringSplitOptions.RemoveEmptyEntries)
        Dim strFieldid As String = arrTmp(0)
        Dim strValue As String = arrTmp(1)
        ' Value prefixes: ~ for a partial match with % as wildcard, @ for a field reference, ! or
        ' <> for inequality. TrimStart strips every prefix character, so "<>5" compares against
        ' "5" and "~AB%" becomes the Like pattern "AB*".
        Dim bPartialMatch As Boolean = strValue.StartsWith("~"c)
        Dim bIsFieldRef As Boolean = strValue.StartsWith("@"c)
        Dim bIsInequal As Boolean = strValue.StartsWithAnyOf("!", "<>")

        strValue = strValue.TrimStart("!"c, "<"c, ">"c, "~"c, "@"c)

        ' An invalid field id is reported through ShowError before the value is read.
        If strFieldid.Length <> 5 OrElse Not FieldMap.ContainsKey(strFieldid) Then
          ShowError(New ArgumentException(String.Format("{0} in Bedingung {1} is not a valid field id", strFieldid, strClause)),
                    _TF("Bei der Bedingung {0} handelt es sich um keine gültige Field-ID", strFieldid), True)
        End If
        Dim strCurrentValue As String = Me(strFieldid).ValueString()

        ' An @ value that is not a known field id falls through to the later checks and is
        ' compared as literal text.
        If bIsFieldRef AndAlso FieldMap.ContainsKey(strValue) Then
          If strValue = "UID" Then
            Return (strCurrentValue = Settings.UID)
          Else
            Return (strCurrentValue = Me(strValue).ValueString())
          End If
        ElseIf bIsInequal Then
          Return (strCurrentValue <> strValue)
        ElseIf bPartialMatch Then
          ' Like uses * as its wildcard, so % written in conditions is converted first.
          strValue = strValue.Replace("%", "*")
          Return (strCurrentValue Like (strValue))
        Else
          ' Equals
          Return (strCurrentValue = strValue)
        End If
      Else
        ShowError(New ArgumentException(String.Format("Die Bedingung {0} konnte nicht verarbeitet werden", strClause), "strClause"),
                  _TF("Die Bedingung {0} konnte nicht verarbeitet werden", strClause), True)
      End If
    End If

    Return bTestResult
  End Function

#End Region

  Friend ListUnsavedRows As enListUnsavedRowsMode = enListUnsavedRowsMode.enNever

  ''' <summary>
  ''' Creates a new block from the same engine, optionally on a new connection. Rows or
  ''' KeepRowReferences share every row object with this block, and CloneRows copies them. UniqueIDs
  ''' alone reloads each non-empty, non-dummy record in the new block through SetUniqueID, which
  ''' queries each one. ListUnsavedRows is the only setting copied here; prefetched data is not
  ''' copied.
  ''' </summary>
  Public Function Clone(Optional strCreator As String = "", Optional eCloneFlags As enCloneFlags = enCloneFlags.UniqueIDs, Optional bOpenNewDbConnection As Boolean = False) As clDataBlock
    Dim oNewDataBlock As clDataBlock = GetDataEngine.GetNewDataBlock(strCreator, bOpenNewDbConnection)

    If eCloneFlags.HasFlag(enCloneFlags.Rows) Then
      For Each oTable As mdFieldmap.TableMap.Entry In moRows.Keys
        Dim oRD As clRowData = moRows(oTable)

        If eCloneFlags.HasFlag(enCloneFlags.CloneRows) Then
          oRD = oRD.Clone
        End If

        ' Rows.Add throws if the new block already holds a row for the table.
        oNewDataBlock.Rows.Add(oTable, oRD)
      Next
    ElseIf eCloneFlags.HasFlag(enCloneFlags.UniqueIDs) Then
      For Each oTable As mdFieldmap.TableMap.Entry In moRows.Keys
        Dim oRowDataIdentifier = moRows(oTable).Identifier
        If oRowDataIdentifier IsNot Nothing AndAlso
           Not oRowDataIdentifier.IsEmpty() AndAlso
           oRowDataIdentifier.TableID <> DummyTable().TableID Then
          oNewDataBlock.SetUniqueID(oRowDataIdentifier)
        End If
      Next
    End If
    oNewDataBlock.ListUnsavedRows = Me.ListUnsavedRows

    Return oNewDataBlock
  End Function

  ''' <summary>
  ''' The default Rows shares the other block's row objects; CloneRows gives this block its own
  ''' copies.
  ''' </summary>
  Friend Sub SetUniqueIDsFrom(oOtherDataBlock As clDataBlock, Optional eCloneFlags As enCloneFlags = enCloneFlags.Rows)
    SetUniqueIDsFrom(oOtherDataBlock, Function(oRow As clRowData) As clRowData
                                        If eCloneFlags.HasFlag(enCloneFlags.CloneRows) Then
                                          Return oRow.Clone
                                        Else
                                          Return oRow
                                        End If
                                      End Function)
  End Sub

  ''' <summary>
  '''   Adoption method to set unique ids to another datablock <see cref="SetPrefetchedRows">SetPrefetchedRows</see>()
  ''' </summary>
  ''' <param name="oOtherDataBlock"></param>
  ''' <param name="mapRow">
  '''   map function for datarows.
  '''   e.g. <code>mapRow = Function(row) row.Clone()</code>
  ''' </param>
  Friend Sub SetUniqueIDsFrom(oOtherDataBlock As clDataBlock, Optional mapRow As Func(Of clRowData, clRowData) = Nothing)
    ' Rows of the other block replace rows of the same tables here; tables held only by this block
    ' stay, and a mapper that returns Nothing skips a table.
    For Each oTable As mdFieldmap.TableMap.Entry In oOtherDataBlock.moRows.Keys
      Dim row = oOtherDataBlock.moRows(oTable)
      If mapRow IsNot Nothing Then row = mapRow(row)
      If row IsNot Nothing Then
        Me.Rows.AddOrSet(oTable, row)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Consulted by GetRow(identifier) and both QueryRow overloads before any database query, matched
  ''' by identifier equality; QueryRows with more than one identifier does not use it.
  ''' </summary>
  Private PrefetchedRows As List(Of clRowData) = Nothing

  ''' <summary>
  ''' Searched by GetFormattedFieldDataSave before clProperty is asked; filled by PrefetchRows.
  ''' </summary>
  Private PrefetchedProperties As List(Of clProperty) = Nothing

#Region "delegates"
  ''' <summary>
  ''' A select that returns Nothing clears the prefetched rows instead of keeping older ones.
  ''' </summary>
  Friend Sub SetPrefetchedRows(strSelect As String)
    Dim result = DataEngine.GetRowDataList(strSelect, Nothing, True, True)
    If result Is Nothing Then
      PrefetchedRows = Nothing
    Else
      SetPrefetchedRows(result)
    End If
  End Sub

  ''' <summary>
  ''' ToList builds a new list, so later changes to the source sequence do not affect
  ''' PrefetchedRows; the row objects themselves are shared.
  ''' </summary>
  Friend Sub SetPrefetchedRows(oRows As IEnumerable(Of clRowData))
    If oRows Is Nothing Then
      PrefetchedRows = Nothing
    Else
      PrefetchedRows = oRows.ToList()
    End If
  End Sub

  ''' <summary>
  ''' Without a table id all prefetched rows are cleared; with one, only that table's rows are
  ''' removed.
  ''' </summary>
  Friend Sub ClearPrefetchedRows(Optional strTableId As String = Nothing)
    If PrefetchedRows Is Nothing Then
      Return
    ElseIf strTableId Is Nothing Then
      PrefetchedRows = Nothing
    Else
      PrefetchedRows.RemoveAll(Function(rd) rd.Identifier.TableID = strTableId)
    End If
  End Sub

  ''' <summary>
  ''' Row elements go straight into Rows, replacing the table's current row or removing it when the
  ''' element carries no row data; they are not added to PrefetchedRows. Property requests are
  ''' appended to PrefetchedProperties, which is emptied first, so each call replaces the previous
  ''' set of properties.
  ''' </summary>
  Friend Sub PrefetchRows(oPrefetchDataList As List(Of clMimevelData.clElement))
    If oPrefetchDataList Is Nothing Then
      Return
    End If

    If PrefetchedProperties IsNot Nothing Then
      PrefetchedProperties.Clear()
    End If

    oPrefetchDataList.ForEach(Sub(oPrefetchRow)
                                If TypeOf oPrefetchRow Is clMimevelData.clRow Then
                                  With DirectCast(oPrefetchRow, clMimevelData.clRow)
                                    If .Table IsNot Nothing Then
                                      If .Data?.Row IsNot Nothing Then
                                        Me.Rows(.Table) = .Data?.Row
                                      Else
                                        Me.Rows.Remove(.Table)
                                      End If
                                    End If
                                  End With

                                ElseIf TypeOf oPrefetchRow Is clMimevelData.clPropertyRequest Then
                                  If PrefetchedProperties Is Nothing Then
                                    PrefetchedProperties = New List(Of clProperty)
                                  End If
                                  PrefetchedProperties.Add(DirectCast(oPrefetchRow, clMimevelData.clPropertyRequest).Data)
                                End If
                              End Sub)
  End Sub

#End Region

  ''' <summary>
  ''' While True, moCache_CacheChanged ignores notifications, so rows stay as loaded even when the
  ''' cache reports changes.
  ''' </summary>
  Public Property SuppressCacheEvents As Boolean = False
  Public Property CounterValueCacheFillCount As Integer = 0
#End Region

  ''' <summary>Zusatzangaben zu Tabellen dieses Datenblocks (z.B. ERList.BEAField).</summary>
  Public ReadOnly Property xta As New clTableAttributes

End Class
