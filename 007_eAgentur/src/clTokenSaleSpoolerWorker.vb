' Runs a background thread that repeatedly asks for spooler entries in each active status and
' hands them one at a time to the shared clTokenSaleSpooler instance. Start creates a fresh
' cancellation source and thread unless a thread is still alive. Stop cancels, waits a bounded
' time and clears both, so Start can be called again afterwards. Each cycle walks the statuses in
' array order, processes each entry under a lock on the spooler, then waits for the poll interval
' or for cancellation. Exceptions in a cycle are logged and the loop continues.
Imports System.Threading

Public Class clTokenSaleSpoolerWorker


    Private ReadOnly _dataBlock As clDataBlock
    Private ReadOnly _pollIntervalMs As Integer
    Private _cts As CancellationTokenSource
    Private _workerThread As Thread
    ''' <summary>
    ''' Statuses polled in this order in every cycle. Entries in any other status are not fetched by
    ''' this worker. The texts are passed unchanged to GetSpoolerEntries.
    ''' </summary>
    Private activeStatuses As String() = {"100 - Precheck", "110 - Waiting for Approval", "115 - Waiting for Wallet Unlock", "120 - Waiting for Signature", "125 - Waiting for Funding", "130 - Waiting for Broadcast", "200 - Waiting for Confirmation"}

    ''' <summary>
    ''' The default of 5000 ms is the pause after each cycle finishes, not a fixed period.
    ''' Processing time adds to it, including one second per processed entry.
    ''' </summary>
    Public Sub New(dataBlock As clDataBlock, Optional pollIntervalMs As Integer = 5000)
        _dataBlock = dataBlock
        _pollIntervalMs = pollIntervalMs
    End Sub

    ''' <summary>
    ''' Starts the background worker thread (if not already running)
    ''' </summary>
    Public Sub Start()
        If _workerThread IsNot Nothing AndAlso _workerThread.IsAlive Then
            Return ' already running
        End If

        ' A new source is needed for each run because a cancelled token cannot be reset.
        _cts = New CancellationTokenSource()
        _workerThread = New Thread(AddressOf PollLoop) With {
            .IsBackground = True,
            .Name = "TokenSaleSpoolerWorker" ' helps for debugging
        }
        _workerThread.Start()
    End Sub

    ''' <summary>
    ''' Stops the background worker gracefully
    ''' </summary>
    Public Sub [Stop]()
        If _cts IsNot Nothing Then
            _cts.Cancel()
            ' Join returns after at most 10 seconds whether or not the thread has ended, and the
            ' references are then cleared anyway.
            _workerThread?.Join(TimeSpan.FromSeconds(10)) ' wait max 10 s
            _cts = Nothing
            _workerThread = Nothing
        End If
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _workerThread IsNot Nothing AndAlso _workerThread.IsAlive
        End Get
    End Property

    Private Sub PollLoop()
        Dim oSpooler As clTokenSaleSpooler = clTokenSaleSpooler.Instance
        While Not _cts.Token.IsCancellationRequested
            Try
                For Each strStatus In activeStatuses
                    Dim entries = clTokenSaleSpooler.GetSpoolerEntries(_dataBlock, strStatus)

                    For Each entry In entries
                        ' Cancellation is checked between entries and between statuses, so Stop
                        ' waits at most for the current entry and its one-second pause.
                        If _cts.Token.IsCancellationRequested Then Exit For
                        ProcessNext(entry)
                    Next

                    If _cts.Token.IsCancellationRequested Then Exit For
                Next
            Catch ex As Exception
                ' Log the error, but don't let it kill the loop
                mdLogger.SilentlyIgnoreException(ex)
            End Try

            ' Wait for cancellation or timeout
            Try
                ' WaitOne returns True as soon as the token is cancelled, which ends the loop at
                ' once. It returns False after the interval, which starts the next cycle.
                If _cts.Token.WaitHandle.WaitOne(_pollIntervalMs) Then
                    Exit While
                End If
            Catch ex As Exception
                Exit While
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Public, so callers outside the poll loop can use it too. The SyncLock on the shared spooler
    ''' instance serializes every caller. The one-second sleep happens inside the lock, holding it
    ''' for that time after each step. InvalidOperationException is swallowed without logging, while
    ''' other exceptions are logged.
    ''' </summary>
    Public Sub ProcessNext(entry As clTokenSaleSpoolEntry)
        Dim oSpooler As clTokenSaleSpooler = clTokenSaleSpooler.Instance

        SyncLock oSpooler
            Try
                oSpooler.ProcessNextStep(entry)
                System.Threading.Thread.Sleep(1000)
            Catch ex As InvalidOperationException
            Catch ex As Exception
                ' Log the error, but don't let it kill the loop
                mdLogger.SilentlyIgnoreException(ex)
            End Try
        End SyncLock
    End Sub
End Class
