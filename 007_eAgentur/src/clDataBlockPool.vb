' Keeps a small stack of reusable clDataBlock instances, each wrapped in a Lease that records the
' owner string in the block's Creator. Callers obtain a lease through Acquire and return it
' through Release or by disposing it. Both calls go through the single shared Instance and lock on
' freeList. Acquire reuses the most recently released lease or asks clDataEngine for a new block.
' Release keeps at most two idle leases, disposes the block of any further one, and refuses leases
' whose block still has a transaction running.
Imports System.Collections.Generic

''' <summary>
''' Pool, from which instances of clDataBlock are created
''' </summary>
Public Class clDataBlockPool
    ''' <summary>
    ''' Set through EnableChangeObserver. When true, Acquire switches the change observer on for the
    ''' data engine of a reused block; it never switches it off and is not applied to freshly
    ''' created blocks.
    ''' </summary>
    Private Shared gmbEnableChangeObserver As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Acquires a clDataBlock from the pool or creates a new one.
    ''' </summary>
    Public Shared Function Acquire(ByVal currentOwner As String) As Lease
        Return Instance.AcquireImpl(currentOwner)
    End Function

    Friend Shared WriteOnly Property EnableChangeObserver As Boolean
        Set(value As Boolean)
            gmbEnableChangeObserver = value
        End Set
    End Property

    ''' <summary>
    ''' Releases a leased clDataBlock into the pool
    ''' </summary>
    Public Shared Sub Release(ByVal leasedBlock As Lease)
        Instance.ReleaseImpl(leasedBlock)
    End Sub

    Public Class Lease
        Implements IDisposable
        Public mDataBlock As clDataBlock

        ''' <summary>
        ''' Changes or retrieves the creator string
        ''' </summary>
        Public Property CurrentOwner As String
            Set(value As String)
                ' A null owner is stored as "clDataBlockPool", which marks an idle pooled block.
                ' After DisposeDataBlock there is no block, so the setter does nothing.
                If Me.DataBlock IsNot Nothing Then
                    If value Is Nothing Then
                        Me.DataBlock.Creator = "clDataBlockPool"
                    Else
                        Me.DataBlock.Creator = value
                    End If
                End If
            End Set
            Get
                If Me.DataBlock Is Nothing Then Return Nothing
                Return Me.DataBlock.Creator
            End Get
        End Property

        Public ReadOnly Property DataBlock As clDataBlock
            Get
                Return Me.mDataBlock
            End Get
        End Property

        Friend Sub New(ByVal dataBlock As clDataBlock, currentOwner As String)
            Me.mDataBlock = dataBlock
            ' Unlike the CurrentOwner setter, this assigns directly, so a null owner stays null.
            dataBlock.Creator = currentOwner
        End Sub

        Sub Dispose() Implements IDisposable.Dispose
            ' If Release throws because a transaction is running, the owner is not reset and the
            ' lease is not pooled.
            clDataBlockPool.Release(Me)
            Me.CurrentOwner = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        Friend Sub DisposeDataBlock()
            Me.DataBlock.Dispose()
            ' Clearing the field turns later CurrentOwner reads and writes into no-ops, which
            ' Dispose relies on right after Release.
            Me.mDataBlock = Nothing
        End Sub

        Public Shared Widening Operator CType(oLease As Lease) As clDataBlock
            Return oLease.DataBlock
        End Operator
    End Class

#Region " Pool Stuff "

    Private Shared Instance As New clDataBlockPool()
    Private Shared freeList As New Stack(Of Lease)

    Public Function AcquireImpl(ByVal currentOwner As String) As Lease
        SyncLock freeList
            Dim mdb As Lease = Nothing
            If (freeList.Count = 0) Then
                mdb = New Lease(clDataEngine.GetNewDataBlock("clDataBlockPool"), currentOwner)
            Else
                mdb = freeList.Pop()
                mdb.CurrentOwner = currentOwner
                If gmbEnableChangeObserver Then
                    If mdb.DataBlock IsNot Nothing Then
                        If mdb.DataBlock.GetDataEngine IsNot Nothing AndAlso Not mdb.DataBlock.GetDataEngine.EnableChangeObserver Then
                            mdb.DataBlock.GetDataEngine.EnableChangeObserver = gmbEnableChangeObserver
                        End If
                    End If

                End If
            End If
            Return mdb
        End SyncLock
    End Function

    Public Sub ReleaseImpl(ByVal leasedBlock As Lease)
        SyncLock freeList
            ' For example, with 0 or 1 idle leases the released one is pushed. With 2 already
            ' stored, its block is disposed instead, so no more than two idle leases are held.
            If freeList.Count > 1 Then
                leasedBlock.DisposeDataBlock()
                Return
            End If

            ' This check runs only for leases that would be kept, so a block disposed above is
            ' never checked.
            If leasedBlock.DataBlock.ExecLayer.TransactionRunning Then
                Throw New mimevel.common.Exceptions.MimevelException("clDataBlockPool: Release of clDataBlock lease with running transaction! Owner=" & leasedBlock.CurrentOwner & " " & leasedBlock.DataBlock.ExecLayer.GetCurrentTransactionInfo)
            End If
            freeList.Push(leasedBlock)
            leasedBlock.CurrentOwner = Nothing


        End SyncLock

    End Sub

#End Region

End Class
