' Queues archive metadata updates triggered by data changes and runs them one by one on a single
' shared background thread. Run starts that thread on first use and clones the caller's data block
' once into a shared block. It then resolves the changed row into a clArchiveMetaDataBaseData and,
' when an event reference exists, enqueues a delegate that raises the update-archive-metadata
' event against the clone. The worker dequeues delegates in FIFO order under a lock on the queue,
' logs failures and keeps going, and polls every 100 ms when idle. During shutdown it stops itself
' once the queue is empty; StopBackgroundWorker clears the run flag and waits for the thread to
' leave the running or sleeping state.
Imports System.Threading

Public Class clDataChangeEvent_ArchiveMetaData
    Inherits clDataChangeEventMgr.clMessage


    ''' <summary>
    ''' Snapshot taken once in the constructor: the ER row referencing the target, plus every other
    ''' ER row of the same event that has the table's default owner.
    ''' </summary>
    Public Class clArchiveMetaDataBaseData
        Inherits clManagedClass

        Private moTarget As clRowIdentifier
        Private moEventReference As clEventReference
        ''' <summary>
        ''' Stays empty when the target resolves to no ER row.
        ''' </summary>
        Private mColOtherEventReferences As New List(Of clEventReference)

        ''' <summary>
        ''' Leaves the target and event reference as Nothing and the list empty.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal oDataBlock As clDataBlock, ByVal oTarget As clRowIdentifier)
            MyBase.New(oDataBlock)
            Dim oQuery = New clSQLQueryNew(xtbl.ER.Table)
            Dim oReader As List(Of clRowData)
            Dim oBulkLoadQuery As clSQLQueryNew

            moTarget = oTarget

            ' The inner joins let only ER rows with matching EE and FI rows qualify for the target
            ' filter below.
            oQuery.From.AddTable(xtbl.EE.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)
            oQuery.From.AddTable(xtbl.FI.Table, mdPublicEnums.JOIN_TYPE.INNER_JOIN)

            oQuery.Where.Parts.Add(New clSQLQueryNew.clConditionRowIdentifier(oTarget))

            oQuery.MaxRecords = 1

            oReader = oQuery.GetHierarchicalRowDataList(oDataBlock)
            ' With no match, EventReference stays Nothing, and Run then queues nothing.
            If oReader.Count > 0 Then
                moEventReference = New clEventReference(oDataBlock, oReader(0))

                oBulkLoadQuery = New clSQLQueryNew(xtbl.ER.Table)
                oBulkLoadQuery.Where.AddSimplePart(xtbl.ER.EventID, moEventReference.Event.Key)
                oBulkLoadQuery.Where.AddSimplePart(xtbl.ER.Owner, xtbl.ER.Table.DefaultOwner())
                ' Excludes the primary reference by its ID, so the list holds only sibling
                ' references.
                oBulkLoadQuery.Where.AddSimplePart(xtbl.ER.ID, moEventReference.Key, enClause_Operator.Clause_NotEqual)
                For Each oRow As clRowData In oBulkLoadQuery.GetRowDataList(oDataBlock)
                    mColOtherEventReferences.Add(New clEventReference(oDataBlock, oRow))
                Next
            End If
        End Sub

        Public ReadOnly Property TargetIdentifier As clRowIdentifier
            Get
                Return moTarget
            End Get
        End Property

        Public ReadOnly Property EventReference As clEventReference
            Get
                Return moEventReference
            End Get
        End Property

        Public ReadOnly Property OtherEventReferences As List(Of clEventReference)
            Get
                ' A new list is returned so callers cannot add to or remove from the internal
                ' collection.
                Return New List(Of clEventReference)(mColOtherEventReferences)
            End Get
        End Property

    End Class

    Friend Const ARCHIVEMETADATA_THREAD_NAME As String = "clDataChangeEvent_ArchiveMetaData.Worker"
    ''' <summary>
    ''' Used as a FIFO queue despite the name; it is also the lock object for pushes, dequeues and
    ''' the shutdown emptiness check.
    ''' </summary>
    Private Shared ArchiveMetaDataStack As New Queue(Of System.Action)()

    Private Shared WithEvents ArchiveMetaDataThread As New Threading.Thread(AddressOf ArchiveMetaDataWorker) With {.Name = ARCHIVEMETADATA_THREAD_NAME}
    ''' <summary>
    ''' Set from the first Run's block and reused by all later queued actions.
    ''' </summary>
    Private Shared ArchiveMetaDataDataBlock As clDataBlock = Nothing
    Friend Shared ArchiveMetaDataThreadRun As Boolean = True


    Private Shared Sub ArchiveMetaDataWorker()
        Do While ArchiveMetaDataThreadRun
            Dim oAction As System.Action = Nothing

            SyncLock ArchiveMetaDataStack
                If ArchiveMetaDataStack.Count > 0 Then
                    oAction = ArchiveMetaDataStack.Dequeue
                End If
            End SyncLock

            If oAction IsNot Nothing Then
                Try
                    oAction()
                Catch ex As Exception
                    If Settings.DBProps.Environment = enEnvironmentType.DEV Then ShowError(ex, ex.Message)
                    LogException(NameOf(clDataChangeEvent_ArchiveMetaData), ex)
                End Try
            Else
                ' Idle poll interval; the worker spends most idle time in WaitSleepJoin.
                Thread.Sleep(100)
                If clSystemBoot.IsShuttingDown Then
                    SyncLock ArchiveMetaDataStack
                        ' The count is checked under the lock, so the worker exits only when no
                        ' queued action is left unprocessed.
                        If ArchiveMetaDataStack.Count = 0 Then
                            ' Runs on the worker itself, so the CurrentThread test in
                            ' StopBackgroundWorker skips waiting on its own thread.
                            StopBackgroundWorker()
                            Exit Do
                        End If
                    End SyncLock
                End If
            End If
        Loop
    End Sub


    Public Sub ArchiveMetaDataStackPush(ByVal oAction As System.Action)
        SyncLock ArchiveMetaDataStack
            ArchiveMetaDataStack.Enqueue(oAction)
        End SyncLock
    End Sub


    Friend Shared Sub StopBackgroundWorker()
        If ArchiveMetaDataThread IsNot Nothing Then
            Try
                ArchiveMetaDataThreadRun = False

                ' Waits in 10 ms steps while the worker is Running or WaitSleepJoin, which
                ' includes its 100 ms idle sleep.
                While ArchiveMetaDataThread IsNot Thread.CurrentThread AndAlso (ArchiveMetaDataThread.ThreadState = Threading.ThreadState.Running OrElse ArchiveMetaDataThread.ThreadState = Threading.ThreadState.WaitSleepJoin)
                    Thread.Sleep(10)
                End While
                ArchiveMetaDataThread = Nothing

            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If
    End Sub


    Public Overrides Function Run(ByVal DataBlock As clDataBlock, ByVal lType As clDataChangeEventMgr.enChangeEventMessageType, ByVal oSQL As clSQLQuery, ByVal oDiffRow As clRowData, ByVal oRowNew As clRowData, ByVal oRowOld As clRowData, ByVal strUser As String) As Object

        ' The lock makes concurrent first calls start the thread only once; Thread.Start on an
        ' already started thread throws.
        SyncLock ArchiveMetaDataThread
            If ArchiveMetaDataThread.ThreadState = Threading.ThreadState.Unstarted Then ArchiveMetaDataThread.Start()
        End SyncLock

        If ArchiveMetaDataDataBlock Is Nothing Then ArchiveMetaDataDataBlock = DataBlock.Clone(NameOf(clDataChangeEvent_ArchiveMetaData), clDataBlock.enCloneFlags.CloneRows, True)

        ' The diff row's identifier is preferred, with the new row's identifier as the fallback.
        Dim oMetaData = New clArchiveMetaDataBaseData(DataBlock, If(oDiffRow Is Nothing, oRowNew.Identifier, oDiffRow.Identifier))
        If oMetaData.EventReference IsNot Nothing Then
            ' The lambda captures the metadata built now from the caller's block, but the event
            ' itself is raised later on the worker with the cloned block.
            ArchiveMetaDataStackPush(Sub() DataChangeEventMgr.eAgenturEvent(ArchiveMetaDataDataBlock, clDataChangeEventMgr.enAction.enUpdateArchiveMetaData, oMetaData))
        End If

        Return Nothing
    End Function

End Class
