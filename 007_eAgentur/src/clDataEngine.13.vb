' Streams the rows of one SQL query into a queue of hierarchical clRowData objects, and defines
' the small holder classes that the data engine's transactions and schema changes use. FetchData
' runs the reader and walks each record through the levels and slots of Levels, using the
' identifier columns to decide when a row is new or repeated. Finished top-level rows are passed
' to Enqeue, which signals DataAvailable. clSimpleTransactionInfo and its subclasses collect the
' changed rows and IDs during a transaction. clAlterTablesTransaction keeps a stack of nested
' states and calls optional begin and commit stored procedures as each state is entered or left.
Option Compare Text

Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.Collections

Imports System.Xml
Imports System.Threading.Thread
Imports System.Data.SqlClient
Imports eAgentur.mdGenericFunctions
Imports System.Data.Common
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Security.Cryptography.Xml
Imports System.Xml.Serialization
Imports System.Threading


Imports garveLin.mdFieldmap
Imports System.Drawing.Printing
Imports System.Linq

Imports eAgentur.clDataEngine.clRowStream

Partial Public Class clDataEngine
	Implements IDisposable

    Partial Public Class clRowStream
        ''' <summary>
        ''' Signature for callbacks that build a value of type T from a data block and one row.
        ''' </summary>
        Public Delegate Function FactoryDelegate(Of T)(Datablock As clDataBlock, oRow As clRowData) As T

        ''' <summary>
        ''' Runs SQL and turns each record into rows for the level layout in Levels, so that joined
        ''' columns become parent rows with their SubRows. A top-level row is queued only once a
        ''' different top-level identifier appears, or when the reader ends. Errors are stored in
        ''' FailureException and logged, not rethrown, and DataAvailable is set in Finally so a
        ''' waiting reader wakes on every path.
        ''' </summary>
        Private Sub FetchData(oConnectionLock As clExecLayer.clLockedResource)
            Dim oDR As DbDataReader = Nothing
            Try
                ' The connection lock is held only while the command runs and the reader opens;
                ' reading the records happens after it is released.
                Using oConnectionLock.ReceiveLock
                    ' With SequentialAccess, columns must be read in increasing order, so lField
                    ' only ever moves forward within a record.
                    oDR = DataEngine.ExecLayer.ExecuteDataReader(SQL, Parameters, Nothing, True, Trace, mdGlobals.Settings.DBProps.CommandTimeOut.Value, CommandBehavior.SequentialAccess)
                End Using

                ' With no reader there is nothing to stream; Finally still sets DataAvailable.
                If oDR Is Nothing Then Exit Sub

                ' Per-level slot arrays for up to ten levels (indices 0 to 9). RowIdentifiers
                ' holds the last identifier seen in each slot, and ArrOfRows holds the row being
                ' built there; each inner array is sized on first use to the slot count of its
                ' level.
                Dim RowIdentifiers(0 To 9)() As clRowIdentifier
                Dim ArrOfRows(0 To 9)() As clRowData

                ' Holds the top-level row queued most recently inside the loop, so the final flush
                ' after the loop does not queue it a second time.
                Dim oFirstRow As clRowData = Nothing
                Dim nDataRows As Integer
                While oDR.Read

                    ' With no layout given, one is built from the reader's own columns: one level
                    ' with one slot, using the table of the first field.
                    If Levels Is Nothing Then
                        Dim fields As New clRowData.clFieldList
                        fields.AddRange(oDR)
                        'this is because Where Fields could not be delivered but we have whole FieldLists


                        Levels = New clQuery.clQueryLevel()() {New clQuery.clQueryLevel() {New clQuery.clQueryLevel With {.Fields = New clSQLQueryNew.clFieldList(fields), .Table = fields.First.Table}}}

                    End If


                    ' Each record is walked again from level 0, slot 0.
                    Dim nLevel As Integer
                    nLevel = 0
                    Dim nLevelRow As Integer
                    nLevelRow = 0
                    ' When the row counter reaches MaxLines, DataTruncated is set and reading
                    ' stops; the record that hits the limit is not processed.
                    If mdTools.IncAfter(nDataRows, 1) = MaxLines Then
                        DataTruncated = True
                        Exit While
                    End If

                    Dim lField As Integer
                    lField = 0
                    ' Each slot takes columns in this order: owner, key, an optional table ID, an
                    ' optional Key2, then its own fields. With two fields and neither option, a
                    ' slot uses columns 0 to 3 and the next slot starts at 4.
                    Do While lField < oDR.VisibleFieldCount
                        ' An empty slot uses no columns; only the slot index moves on.
                        If Levels(nLevel)(nLevelRow) Is Nothing Then
                            nLevelRow += 1
                            Continue Do
                        End If

                        Dim strIdentifier_Owner As String = mdDeEncode.Decode(oDR.Item(mdTools.IncAfter(lField, 1)).ToString)
                        Dim strIdentifier_Key As String = mdDeEncode.Decode(oDR.Item(mdTools.IncAfter(lField, 1)).ToString)
                        ' The table ID defaults to the level's table, and comes from a column only
                        ' when the query is not Distinct or the result holds a table ID column.
                        Dim strIdentifier_TableID As String = Levels(nLevel)(nLevelRow).Table.TableID
                        If Not Distinct OrElse ContainsTableIDColumn Then
                            strIdentifier_TableID = mdDeEncode.Decode(oDR.Item(mdTools.IncAfter(lField, 1)).ToString)
                        End If

                        If RowIdentifiers(nLevel) Is Nothing Then ReDim RowIdentifiers(nLevel)(0 To Levels(nLevel).Length - 1)

                        If ArrOfRows(nLevel) Is Nothing Then
                            ReDim ArrOfRows(nLevel)(0 To Levels(nLevel).Length - 1)
                        End If


                        Dim oRowIdentifier As New clRowIdentifier(strIdentifier_Owner, strIdentifier_Key, strIdentifier_TableID)


                        ' When a slot gets a different non-empty identifier, the entries at the
                        ' same slot index in every deeper level are cleared. This keeps the
                        ' children of the previous parent from being attached to the new one.
                        If RowIdentifiers(nLevel)(nLevelRow) IsNot Nothing AndAlso Not oRowIdentifier.IsEmpty AndAlso Not RowIdentifiers(nLevel)(nLevelRow).IsEmpty AndAlso Not RowIdentifiers(nLevel)(nLevelRow).Equals(oRowIdentifier) Then
                            For n As Int32 = nLevel + 1 To RowIdentifiers.Length - 1
                                If RowIdentifiers(n) IsNot Nothing AndAlso RowIdentifiers(n).Length > nLevelRow Then RowIdentifiers(n)(nLevelRow) = Nothing : ArrOfRows(n)(nLevelRow) = Nothing
                            Next

                        End If

                        RowIdentifiers(nLevel)(nLevelRow) = oRowIdentifier


                        ' The Key2 column exists only for tables that have one, and reading it
                        ' shifts every later column by one.
                        If RowIdentifiers(nLevel)(nLevelRow).Table.ContainsKey2Column Then RowIdentifiers(nLevel)(nLevelRow).Key2 = oDR.Item(mdTools.IncAfter(lField, 1)).ToString

                        ' nLevelRow is 0 here, so the test applies only to a level with a single
                        ' slot: an empty identifier there ends the record, and no deeper level is
                        ' read.
                        If RowIdentifiers(nLevel)(nLevelRow).IsEmpty AndAlso (Levels(nLevel).Length <= 1 OrElse Levels(nLevel).Length <= nLevelRow + 1) AndAlso nLevelRow = 0 Then Exit Do

                        ' AndAlso binds tighter than OrElse, so the final non-empty test applies
                        ' only to the Compare term. A new row is built when every child must be
                        ' returned, when the slot is still empty, or when the identifier changed
                        ' to a non-empty one.
                        If ReturnOneRowForEveryChild OrElse ArrOfRows(nLevel)(nLevelRow) Is Nothing OrElse Not RowIdentifiers(nLevel)(nLevelRow).Compare(ArrOfRows(nLevel)(nLevelRow).Identifier) AndAlso Not RowIdentifiers(nLevel)(nLevelRow).IsEmpty Then
                            ' A new top-level row means the previous one is complete, so the
                            ' previous one is queued before it is replaced.
                            If nLevel = 0 AndAlso ArrOfRows(nLevel)(nLevelRow) IsNot Nothing Then
                                oFirstRow = ArrOfRows(nLevel)(nLevelRow)
                                Enqeue(ArrOfRows(nLevel)(nLevelRow))
                            End If
                            ' FillRow advances lField by reference past this slot's field columns.
                            ArrOfRows(nLevel)(nLevelRow) = FillRow(Levels(nLevel)(nLevelRow).RowFields, oDR, RowIdentifiers(nLevel)(nLevelRow), lField)

                            If nLevel > 0 Then
                                Dim realLevel As Integer = 0
                                ' The parent is the slot with the same index in the level above if
                                ' that slot exists, otherwise slot 0. For example, level 1 slot 2
                                ' under a level 0 with one slot attaches to ArrOfRows(0)(0).
                                If ArrOfRows(nLevel - 1).Length > nLevelRow Then realLevel = nLevelRow
                                ' A child is attached to its parent only once; a row whose
                                ' identifier is already among the parent's SubRows is skipped.
                                If Not ArrOfRows(nLevel)(nLevelRow).IsEmpty AndAlso ArrOfRows(nLevel - 1)(realLevel).SubRows.FindAll(Function(oFindRow As clRowData) oFindRow.Identifier.Equals(ArrOfRows(nLevel)(nLevelRow).Identifier)).Count = 0 Then ArrOfRows(nLevel - 1)(realLevel).SubRows.Add(ArrOfRows(nLevel)(nLevelRow))
                            End If
                        Else
                            ' The row repeats the current one, so its field columns are skipped;
                            ' the identifier and Key2 columns have already been read.
                            lField += Levels(nLevel)(nLevelRow).Fields.Count
                        End If


                        ' Moves to the next slot of this level, or after the last slot to slot 0
                        ' of the next level.
                        If Levels(nLevel).Length > 1 AndAlso Levels(nLevel).Length > nLevelRow + 1 Then
                            nLevelRow += 1
                        Else
                            nLevelRow = 0
                            nLevel += 1
                        End If

                    Loop

                End While

                ' Flushes the top-level row still being built when the reader ends, unless it is
                ' the one already queued.
                If ArrOfRows(0) IsNot Nothing AndAlso ArrOfRows(0)(0) IsNot Nothing AndAlso ArrOfRows(0)(0) IsNot oFirstRow Then Enqeue(ArrOfRows(0)(0))

            Catch ex As Exception
                FailureException = ex
                LogException("clRowStream.FetchData", SQL, ex)
            Finally
                ' The reader is closed on success and on failure alike.
                If oDR IsNot Nothing Then oDR.Close()
                DataAvailable.Set()
            End Try
        End Sub


        ''' <summary>
        ''' Counts every queued row and stores the first one in moFirstRow when the count reaches 1.
        ''' The queue is changed under a SyncLock on RowQueue, and DataAvailable is set after each
        ''' row so a reader can start before the query ends.
        ''' </summary>
        Private Sub Enqeue(oRow As clRowData)
            If mdTools.Inc(Count, 1) = 1 Then moFirstRow = oRow
            SyncLock RowQueue
                RowQueue.Enqueue(oRow)
            End SyncLock
            DataAvailable.Set()
        End Sub


        ''' <summary>
        ''' Builds one row whose table, owner and key come from oIdentifier, reading one column per
        ''' field from lCounter onward. lCounter is ByRef, so the caller goes on at the first column
        ''' after this row.
        ''' </summary>
        Private Function FillRow(Fields As clRowData.clFieldList, oDR As DbDataReader, oIdentifier As clRowIdentifier, ByRef lCounter As Integer) As clRowData


            ' Position of the current field within the row's Data, starting at 0, in step with the
            ' order of Fields.
            Dim nFieldmapFieldID As Integer
            Dim oRow As New clRowData
            With oRow
                .Table = oIdentifier.Table
                .Owner = oIdentifier.Owner
                .Key = oIdentifier.Key
                .Fields = Fields


                For Each oField As FieldMap.Entry In Fields
                    ' A field past the reader's FieldCount is logged and gets placeholder text,
                    ' and lCounter still advances.
                    If lCounter < oDR.FieldCount Then
                        .SetFieldDataFromDb(oField, oDR.Item(lCounter))
                    Else
                        DBLayer.TestLog("Fieldcount: " & Fields.Count & vbTab & ", lcounter: " & lCounter)
                        .Data(nFieldmapFieldID) = "Not Implemented Out of Range"
                    End If
                    nFieldmapFieldID += 1

                    lCounter += 1
                Next
                ' The row is marked ready only after all its fields have been set.
                .Status = clRowData.enRowStatus.enReady
            End With
            Return oRow
        End Function

    End Class


    ''' <summary>
    ''' Holds the result of a data change together with an error message.
    ''' </summary>
    Public Class clDataChangeResult
        Public ChangeResult As enDataChangeResult
        Public ErrorMessage As String

        Public Sub New(eChangeResult As enDataChangeResult, message As String)
            Me.ChangeResult = eChangeResult
            Me.ErrorMessage = message
        End Sub

    End Class

    ''' <summary>
    ''' Collects the changes of one transaction: changed rows keyed by full ID and flags, and
    ''' changed config row sets grouped by owner.
    ''' </summary>
    Friend Class clSimpleTransactionInfo
        Private ChangedRowsList As New List(Of String)
        Private mDTLogEntries As DataTable
        Private mConfigRowSetChanges As New Dictionary(Of String, List(Of String))

        Public Sub New()
            BulkLog = False
        End Sub

        Friend Sub AddChangedRow(lFlags As Integer, oRow As clRowIdentifier)
            ' The list is not de-duplicated, so adding the same row and flags twice stores two
            ' entries.
            ChangedRowsList.Add(MakeKey(oRow, lFlags))
        End Sub

        Friend Sub AddChangedConfigRowSet(strOwner As String, strTableID As String)
            ' A sub row set table ID is stored under its main row set table ID, so both are
            ' recorded as one entry.
            If IsSubRowSetTableID(strTableID) Then strTableID = MainRowSetTableID(strTableID)
            If Not mConfigRowSetChanges.ContainsKey(strOwner) Then mConfigRowSetChanges.Add(strOwner, New List(Of String))
            ' Each table ID is kept once per owner. The check reads through the copying property,
            ' while the add goes to the private dictionary.
            If Not ConfigRowSetChanges(strOwner).Contains(strTableID) Then mConfigRowSetChanges(strOwner).Add(strTableID)
        End Sub

        Friend Function ContainsChangedRow(lFlags As Integer, oRow As clRowIdentifier) As Boolean
            ' Matches only the same row with the same flags, because the key is the row's FullID,
            ' a space, then the flags number.
            Return ChangedRowsList.Contains(MakeKey(oRow, lFlags))
        End Function

        Private Function MakeKey(oRow As clRowIdentifier, lFlags As Integer) As String
            Return oRow.FullID & " " & lFlags
        End Function

        Friend Sub RemoveConfigRowSet(strOwner As String, strTableID As String)
            ' Removes the table ID exactly as given; the owner's entry stays even when its list
            ' becomes empty.
            If mConfigRowSetChanges.ContainsKey(strOwner) Then mConfigRowSetChanges(strOwner).Remove(strTableID)
        End Sub

        Friend Property BulkLog As Boolean

        Friend Property LogEntries As DataTable
            Get
                Return mDTLogEntries
            End Get
            Set(ByVal value As DataTable)
                mDTLogEntries = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a new dictionary with copied lists, so a caller can change the result without
        ''' changing the tracked state.
        ''' </summary>
        Friend ReadOnly Property ConfigRowSetChanges As Dictionary(Of String, List(Of String))
            Get
                Dim oReturn As New Dictionary(Of String, List(Of String))
                For Each oEntry As KeyValuePair(Of String, Generic.List(Of String)) In mConfigRowSetChanges
                    oReturn.Add(oEntry.Key, New List(Of String)(oEntry.Value))
                Next
                Return oReturn
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Transaction info for deleting a transaction set: the main transaction with its number, plus
    ''' further transactions to delete.
    ''' </summary>
    Friend Class clDeleteFondsTransactionSetTransactionInfo
        Inherits clSimpleTransactionInfo
        Private mlstAdditionalDeleteTransactionsIds As New List(Of clRowIdentifier)

        Public ReadOnly Property AdditionalDeleteTransactionsIds As clRowIdentifier()
            Get
                Return mlstAdditionalDeleteTransactionsIds.ToArray
            End Get
        End Property

        Public ReadOnly TransactionId As clRowIdentifier
        Public ReadOnly TransactionNumber As Integer

        Friend Sub New(oTransactionId As clRowIdentifier, nTransactionNumber As Integer)
            TransactionId = oTransactionId
            TransactionNumber = nTransactionNumber
        End Sub

        Friend Sub AddAdditionalTransactionForDelete(riTransaction As clRowIdentifier)
            ' Duplicates are found with List.Contains, so they depend on how clRowIdentifier
            ' defines equality.
            If Not mlstAdditionalDeleteTransactionsIds.Contains(riTransaction) Then mlstAdditionalDeleteTransactionsIds.Add(riTransaction)
        End Sub

        Friend Sub AddAdditionalTransactionsForDelete(arrTransactionIds As IEnumerable(Of clRowIdentifier))
            For Each riTransaction In arrTransactionIds
                If Not mlstAdditionalDeleteTransactionsIds.Contains(riTransaction) Then mlstAdditionalDeleteTransactionsIds.Add(riTransaction)
            Next
        End Sub
    End Class

    Friend Class clSkipOposAutoUpdateTransactionInfo
        Inherits clSimpleTransactionInfo

        Friend Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Transaction info that carries the old and new identifier of a record.
    ''' </summary>
    Friend Class clChangeOrEleminateRecordTransactionInfo
        Inherits clSimpleTransactionInfo
        Public ReadOnly OldId As clRowIdentifier
        Public ReadOnly NewId As clRowIdentifier

        Friend Sub New(oOldId As clRowIdentifier, oNewId As clRowIdentifier)
            OldId = oOldId
            NewId = oNewId
        End Sub
    End Class


    ''' <summary>
    ''' Keeps lists of added and deleted attributes, added targets and processed actions for each
    ''' sequence.
    ''' </summary>
    Friend Class clProcessActionTransactionInfo
        Inherits clSimpleTransactionInfo

        Private colAddedAttributes As New Dictionary(Of String, List(Of String))
        Private colDeletedAttributes As New Dictionary(Of String, List(Of String))
        Private colAddedAdditionalTargets As New Dictionary(Of String, List(Of clRowIdentifier))
        Private colSequences As New List(Of String)
        Private colProcessedActions As New Dictionary(Of String, List(Of String))


        Public ReadOnly Property Sequences As String()
            Get
                Return colSequences.ToArray
            End Get
        End Property

        ''' <summary>
        ''' Default property. Like the other per-sequence getters, it throws KeyNotFoundException
        ''' for a sequence that was never added or was removed.
        ''' </summary>
        Default Public ReadOnly Property AddedAttributes(strSequence As String) As List(Of String)
            Get
                Return colAddedAttributes(strSequence)
            End Get
        End Property

        Public ReadOnly Property DeletedAttributes(strSequence As String) As List(Of String)
            Get
                Return colDeletedAttributes(strSequence)
            End Get
        End Property

        Public ReadOnly Property AddedAdditionalTargets(strSequence As String) As List(Of clRowIdentifier)
            Get
                Return colAddedAdditionalTargets(strSequence)
            End Get
        End Property

        Public ReadOnly Property ProcessedActions(strSequence As String) As List(Of String)
            Get
                Return colProcessedActions(strSequence)
            End Get
        End Property


        Friend Sub New(strSequence As String)
            AddSequence(strSequence)
        End Sub

        ''' <summary>
        ''' Creates all four lists once per sequence. The processed actions list is checked on its
        ''' own because RemoveSequence keeps it.
        ''' </summary>
        Friend Sub AddSequence(strSequence As String)
            If Not colSequences.Contains(strSequence) Then
                colSequences.Add(strSequence)
                colAddedAttributes.Add(strSequence, New List(Of String))
                colDeletedAttributes.Add(strSequence, New List(Of String))
                If Not colProcessedActions.ContainsKey(strSequence) Then colProcessedActions.Add(strSequence, New List(Of String))
                colAddedAdditionalTargets.Add(strSequence, New List(Of clRowIdentifier))
            End If
        End Sub

        ''' <summary>
        ''' Keeps the processed actions, so adding the same sequence again still has them.
        ''' </summary>
        Friend Sub RemoveSequence(strSequence As String)
            colSequences.Remove(strSequence)
            colAddedAttributes.Remove(strSequence)
            colDeletedAttributes.Remove(strSequence)
            colAddedAdditionalTargets.Remove(strSequence)
        End Sub

        Friend Sub RemoveSequenceComplete(strSequence As String)
            RemoveSequence(strSequence)
            colProcessedActions.Remove(strSequence)
        End Sub

        ''' <summary>
        ''' The sequence must be added first; the Add methods do not create lists.
        ''' </summary>
        Public Sub AddAddedAttributes(strSequence As String, colAttributes As IEnumerable(Of String))
            colAddedAttributes(strSequence).AddRange(colAttributes)
        End Sub

        Public Sub AddDeletedAttributes(strSequence As String, colAttributes As IEnumerable(Of String))
            colDeletedAttributes(strSequence).AddRange(colAttributes)
        End Sub

        Public Sub AddAddedAdditionalTargets(strSequence As String, colAdditionalTargets As IEnumerable(Of clRowIdentifier))
            colAddedAdditionalTargets(strSequence).AddRange(colAdditionalTargets)
        End Sub

        Public Sub AddProcessedAction(strSequence As String, strActionID As String)
            colProcessedActions(strSequence).Add(strActionID)
        End Sub

        ''' <summary>
        ''' Empties the changed data of a sequence but keeps the sequence and its processed actions.
        ''' </summary>
        Public Sub ClearModifiedData(strSequence As String)
            colAddedAttributes(strSequence).Clear()
            colDeletedAttributes(strSequence).Clear()
            colAddedAdditionalTargets(strSequence).Clear()
        End Sub
    End Class

    Friend Class clWhereClauseSettings
        Public CombineByOr As Boolean = False
    End Class


    Public Class clIncludeExcludeLists
        Public ReadOnly moIncludeList As New List(Of String)
        Public ReadOnly moExcludeList As New List(Of String)
    End Class
    Public Class clCheckFieldExistsCache
        Friend mstrLastTableStatement As String = ""
        Friend mstrColumnsResult As New List(Of String)
    End Class

    ''' <summary>
    ''' Brackets schema changes in nested states. Each BeginAlterTable or EnterState pushes a state,
    ''' and each Dispose pops one. Cleanup runs only when the state returns to None.
    ''' </summary>
    Public Class clAlterTablesTransaction
        Implements IDisposable

        Private mstrTableName As String
        Private moDataEngine As clDataEngine
        Private moDataBlock As clDataBlock = Nothing
        Private moDisposables As New List(Of IDisposable)
        Private meState As enState = enState.None
        Private mbModified As Boolean = True
        Private mlstStateStack As New Stack(Of enState)

        Enum enState
            None
            InsideAlterTables
            InsideAlterTable
        End Enum


        ''' <summary>
        ''' A data block passed in here is used but never added to moDisposables, so this object
        ''' does not dispose it.
        ''' </summary>
        Public Sub New(oDataBlock As clDataBlock)
            moDataBlock = oDataBlock
            moDataEngine = oDataBlock.DataEngine
        End Sub

        Public Sub New(oDataEngine As clDataEngine)
            moDataEngine = oDataEngine
        End Sub


        Protected Overridable Sub Dispose(disposing As Boolean)
            ' A Dispose call with nothing left on the stack does nothing.
            If mlstStateStack.Count = 0 Then Exit Sub
            PopState()
            ' Only the outermost Dispose disposes owned objects and clears the engine's link to
            ' this transaction.
            If meState <> enState.None Then Exit Sub
            For Each oDisposable In moDisposables
                oDisposable.Dispose()
            Next
            moDisposables.Clear()
            If moDataEngine IsNot Nothing AndAlso moDataEngine.moAlterTableNotificationTransaction Is Me Then moDataEngine.moAlterTableNotificationTransaction = Nothing
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Creates a data block on first use when none was passed in, and owns it until the
        ''' outermost Dispose.
        ''' </summary>
        Friend ReadOnly Property Datablock As clDataBlock
            Get
                If moDataBlock Is Nothing Then
                    moDataBlock = moDataEngine.GetNewDataBlock("clAlterTablesTransaction", False)
                    moDisposables.Add(moDataBlock)
                End If
                Return moDataBlock
            End Get
        End Property

        ''' <summary>
        ''' Returns Me so the call can open a Using block; the matching Dispose commits the table
        ''' state.
        ''' </summary>
        Public Function BeginAlterTable(strTableName As String, Optional bAutoCommitAlterTables As Boolean = False) As clAlterTablesTransaction

            mstrTableName = strTableName

            PushToNewState(enState.InsideAlterTable)

            Return Me

        End Function

        Private Sub ExecuteStoredProcedureIfAvailable(strSpName As String, ParamArray params() As String)
            mdGlobals.DBLayer.ExecuteStoredProcedureIfAvailable(moDataEngine, strSpName, params)
        End Sub

        Public Sub AddFieldmapField(strFieldID As String, strFriendlyName As String, strRealFieldName As String, strTableID As String, strTableName As String, lFType As Int32, strFFormat As String, Optional strFParameter As String = "", Optional dtReplicationDate As DateTime? = Nothing, Optional bChanged As Boolean = True, Optional strModifiedBy As String = Nothing, Optional strGroup As String = "")
            moDataEngine._AddFieldmapField(Me, strFieldID, strFriendlyName, strRealFieldName, strTableID, strTableName, lFType, strFFormat, strFParameter, dtReplicationDate, bChanged, Coalesce(strModifiedBy, clDataEngine.GetUsernameForLogging(Nothing)), strGroup)
        End Sub
        Public Sub ChangeFieldmapField(strFieldID As String, Optional strFriendlyName As String = "", Optional strRealFieldName As String = "", Optional strTableID As String = "", Optional strTableName As String = "", Optional lFType As Int32 = -1, Optional strFFormat As String = "", Optional strGroup As String = "", Optional strFParameter As String = "", Optional dtReplicationDate As DateTime? = Nothing, Optional bChanged As Boolean = True, Optional strModifiedBy As String = Nothing, Optional bDeprecated As Boolean? = Nothing,
                                       Optional nDecimalDigits As Int32 = -1, Optional enumParameters As String = "")
            ' nDecimalDigits gives the number format "N<Stellen>", enumParameters the field parameters.
            If nDecimalDigits >= 0 Then strFFormat = "N" & nDecimalDigits
            ' Non-empty enumParameters replaces strFParameter.
            If IsNotEmpty(enumParameters) Then strFParameter = enumParameters
            ' When no user is given, the username for logging is recorded as modifier.
            moDataEngine._ChangeFieldmapField(Me, strFieldID, strFriendlyName, strRealFieldName, strTableID, strTableName, lFType, strFFormat, strGroup, strFParameter, dtReplicationDate, bChanged, Coalesce(strModifiedBy, clDataEngine.GetUsernameForLogging(Nothing)), bDeprecated)
        End Sub


        Public Sub SetModified()
            mbModified = True

        End Sub

        ''' <summary>
        ''' Saves the current state, then steps up one state at a time and sends "begin" for each.
        ''' From None to InsideAlterTable this calls the begin procedures for tables and then for
        ''' table; entering a state that is already reached only pushes.
        ''' </summary>
        Private Sub PushToNewState(enState As enState)
            mlstStateStack.Push(meState)
            While meState < enState
                meState += 1
                CallNotification(meState, "begin")
            End While
        End Sub

        ''' <summary>
        ''' Restores the saved state and sends "commit" for each state from the current one down,
        ''' clearing the table name when the table state is left. From InsideAlterTable back to None
        ''' this commits table, then tables.
        ''' </summary>
        Private Sub PopState()
            Dim enTopstate As enState = meState
            meState = mlstStateStack.Pop
            While enTopstate > meState
                CallNotification(enTopstate, "commit")
                If enTopstate = enState.InsideAlterTable Then
                    mstrTableName = Nothing
                End If
                enTopstate -= 1
            End While

        End Sub


        Public Sub EnterState(eState As enState)
            PushToNewState(eState)
        End Sub

        ''' <summary>
        ''' Calls stored procedures named "mimevel_" plus mode plus "_alter_tables" or
        ''' "_alter_table", passing the table name to the table one; each is called only if it
        ''' exists.
        ''' </summary>
        Private Sub CallNotification(notifyState As enState, mode As String)
            Dim Pre As String = "mimevel_" & mode & "_alter_"
            Select Case notifyState
                Case enState.InsideAlterTables
                    ExecuteStoredProcedureIfAvailable(Pre & "tables")
                Case enState.InsideAlterTable
                    ExecuteStoredProcedureIfAvailable(Pre & "table", mstrTableName)

            End Select
            ' At the outermost commit of the table state, the stack is already empty because
            ' PopState pops before it sends notifications.
            If notifyState = enState.InsideAlterTable AndAlso mlstStateStack.Count = 0 AndAlso mode = "commit" Then
                ExecuteStoredProcedureIfAvailable(Pre & "tables")
                If moDataEngine.DBInfo.DBType = enDBType.SQL_SQLSERVER Then
                    ' On SQL Server, builds one batch that calls sp_refreshview for every view so
                    ' the views pick up the changed columns. Fonds_CU_Currency is always left out,
                    ' and further views are left out for enIxbeRen.
                    moDataEngine.ExecLayer.Execute("declare @sql nvarchar(max) =''
						select @sql=@sql+'
							exec sp_refreshview ''' + table_name + ''';' from INFORMATION_SCHEMA.VIEWS
						where table_name!='Fonds_CU_Currency' " + If(mdGlobals.Software = mdFieldmap.enSoftware.enIxbeRen, " AND table_name NOT IN ('View_MU_MandatorStructure', 'View_RI_Risiko', 'TimeseriesBalance', 'GetMandatorStructureByDate', 'GetViewRiskByDate', 'GetInvVDataByDateByProduct') ", "") + "
						--   select @sql
						exec sp_executesql @sql", False, -1, True)
                End If
            End If

        End Sub

        Public Sub DeleteFieldMapField(strFieldID As String)
            moDataEngine._DeleteFieldMapField(Me, strFieldID)
        End Sub

        ''' <summary>
        ''' Overload for an explicit transaction that sends fixed defaults for the parameter,
        ''' replication date, changed flag, modifier and deprecated flag.
        ''' </summary>
        Public Sub ChangeFieldmapField(oAlterTableTransaction As clAlterTablesTransaction, strFieldID As String, Optional strFriendlyName As String = "", Optional strRealFieldName As String = "", Optional strTableID As String = "", Optional strTableName As String = "", Optional lFType As Int32 = -1, Optional strFFormat As String = "", Optional strGroup As String = "")
            moDataEngine._ChangeFieldmapField(oAlterTableTransaction, strFieldID, strFriendlyName, strRealFieldName, strTableID, strTableName, lFType, strFFormat, strGroup, "", Nothing, True, Nothing, Nothing)
        End Sub


        ''' <summary>
        ''' Adds or changes a field through the data engine within this transaction; the cache can
        ''' be shared between calls.
        ''' </summary>
        Public Sub AddOrChangeField(oField As FieldMap.Entry, Optional bUsesFieldIDs As Boolean = False, Optional oXmlFieldMap As XmlDocument = Nothing, Optional oCheckFieldExistsCache As clCheckFieldExistsCache = Nothing)
            moDataEngine._AddOrChangeField(Me, oField, bUsesFieldIDs, oXmlFieldMap, oCheckFieldExistsCache)
        End Sub


        ''' <summary>
        ''' Adds an index through the data engine within this transaction.
        ''' </summary>
        Public Sub AddIndex(strTableID As String, vFields As ArrayList, Optional bUsesFieldIDs As Boolean = True)
            '' Normally the use of Column IDs makes sense so we default to true
            moDataEngine._AddIndex(Me, strTableID, vFields, bUsesFieldIDs)
        End Sub
    End Class

End Class
