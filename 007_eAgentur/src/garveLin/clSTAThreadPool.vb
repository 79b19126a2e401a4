' Runs queued callbacks on a lazily grown set of single-threaded-apartment worker threads.
' QueueUserWorkItem enqueues under the pool's lock, starts a worker when none exists or the queue
' is long, and signals an idle worker. Each worker wakes on its event or every 100 ms, dequeues
' under the same lock and runs the job. ShutdownThreadPool flags and joins the workers one after
' another.
Imports eAgentur
Imports System.Threading

Namespace Global.garveLin
Public Class clSTAThreadPool

    Private maxThreads As Integer = 1
    Private mNewThreadStartThreshold As Integer = 2

    Public Class WorkerJobEntry
        Private ReadOnly method As WaitCallback
        Private ex As Exception
        Private result As Object
        Private state As Object

        Public Sub New(ByVal method As WaitCallback)
            Me.method = method
        End Sub

        Public Sub Execute()
            Try
                Me.method.Invoke(Me.state)
            Catch ex As Exception
                ' Callback exceptions are stored on the entry instead of propagating, so a failing
                ' job does not end its worker thread.
                Me.ex = ex
            End Try
        End Sub
    End Class

    Public Class STAWorkerThreadInstance
        Private mThread As Threading.Thread
        Private moSTAThreadPool As clSTAThreadPool
        Private mbShutdown As Boolean = False
        Private mNewJobAvailableEvent As New Threading.AutoResetEvent(False)
        Friend IsRunning As Boolean
        Private threadIndex As Integer = 0

        Public Sub New(ByVal oSTAThreadPool As clSTAThreadPool)
            moSTAThreadPool = oSTAThreadPool
            mThread = New Threading.Thread(AddressOf WorkerThreadStart)
            mThread.SetApartmentState(Threading.ApartmentState.STA)
            mThread.Name = "clSTAThreadPool Worker Thread #" & Interlocked.Increment(threadIndex).ToString
            mThread.Start()
        End Sub

        Public Sub WorkerThreadStart()
            While mbShutdown = False AndAlso clSystemBoot.IsShuttingDown = False
                ' The 100 ms timeout makes workers poll the queue without a signal and recheck the
                ' shutdown flags.
                mNewJobAvailableEvent.WaitOne(100)
                Dim oEntry As WorkerJobEntry = Nothing
                ' This is the same lock QueueUserWorkItem takes, so enqueue and dequeue never
                ' overlap.
                SyncLock moSTAThreadPool
                    If moSTAThreadPool.jobs.Count > 0 Then
                        oEntry = moSTAThreadPool.jobs.Dequeue
                    End If
                End SyncLock

                If oEntry IsNot Nothing Then
                    IsRunning = True
                    oEntry.Execute()
                    IsRunning = False
                End If
            End While
        End Sub

        Public Sub Shutdown()
            mbShutdown = True
        End Sub

        Public Sub WaitForExit()
            mThread.Join()
        End Sub

        Public Sub NewJobAvailable()
            mNewJobAvailableEvent.Set()
        End Sub
    End Class

    Public Sub New(maxThreads As Integer)
        Me.maxThreads = maxThreads
        ' With maxThreads 3 the threshold is 6: a worker is added once 5 jobs are already waiting,
        ' up to 3 workers.
        mNewThreadStartThreshold = maxThreads * 2
    End Sub

    Private jobs As New Queue(Of WorkerJobEntry)
    Private mWorkerThreads As New List(Of STAWorkerThreadInstance)

    Public Sub QueueUserWorkItem(ByVal method As WaitCallback, ByVal state As Object)
        SyncLock Me
            If mWorkerThreads.Count = 0 OrElse jobs.Count + 1 >= mNewThreadStartThreshold Then

                If mWorkerThreads.Count < maxThreads Then
                    mWorkerThreads.Add(New STAWorkerThreadInstance(Me))
                End If
            End If

            jobs.Enqueue(New WorkerJobEntry(method))
            For Each thread In mWorkerThreads
                If thread.IsRunning = False Then
                    thread.NewJobAvailable()
                    Exit For
                End If
            Next
            ' Worker 0 is signalled too, even when another idle worker was already woken.
            If mWorkerThreads.Count > 0 Then
                mWorkerThreads(0).NewJobAvailable()
            End If
        End SyncLock
    End Sub

    Public Sub ShutdownThreadPool()
        SyncLock Me
            'Stop all threads
            For Each thread In mWorkerThreads
                thread.Shutdown()
                thread.WaitForExit()
            Next
            Return
        End SyncLock
    End Sub
End Class
End Namespace
