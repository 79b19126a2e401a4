' Hands out TX Text Control server instances from a per-thread pool and takes them back.
' TextControlFactory serves callers that are off the main UI thread, in console mode, without a
' main form, or asking for a new instance from the thread's own TextControlCacheEntry. All other
' callers get the main form's control. TextControlDispose returns a pooled control through
' GiveBack. When a MimevelThreadWrapper thread exits, CleanupAll empties that thread's pool. The
' shared ThreadLocal holds one entry per thread, and the shared TextControlFactory and
' TextControlDispose also lock on it.
Imports eAgentur.Net.Tools
Imports System.Threading

Public Class clTextControl
    Public Class TextControlCacheEntry

        ''' <summary>
        ''' Controls handed out by GetTextControlInstance and not yet returned; GiveBack acts only
        ''' on controls found here, and CleanupAll clears the list without disposing them.
        ''' </summary>
        Public oInUse As New List(Of clWordFileHandler.ITextControl)

        ''' <summary>
        ''' Idle controls that GetTextControlInstance takes before it creates a new one; this list
        ''' is locked separately from oInUse.
        ''' </summary>
        Public oAvailable As New List(Of clWordFileHandler.ITextControl)

        Private moOwningThread As Thread 'The thread that owns this instance of the TextControlCacheEntry
        Private Const cnMaxPoolSize As Integer = 0

        ''' <summary>
        ''' Runs before the first entry is created, so the TX Text Control entry assemblies are set
        ''' before any control is made.
        ''' </summary>
        Shared Sub New()
            InitEntryAssemblies()
        End Sub

        ''' <summary>
        ''' Reuses the first idle control, reset to an A4 page, or creates a new server control when
        ''' none is idle, then records it in oInUse before returning it.
        ''' </summary>
        Public Function GetTextControlInstance() As clWordFileHandler.ITextControl
            Dim oResult As clWordFileHandler.ITextControl

            SyncLock oAvailable
                If oAvailable.Count = 0 Then
                    oResult = New clWordFileHandler.TxServerTextControlWrapper
                    oResult.Create()

                    SetLayoutPrinter(oResult)

                Else
                    oResult = oAvailable.Item(0)
                    oAvailable.Remove(oResult)
                    oResult.Invoke(
                        Sub()
                            clWordFileHandler.InitTxTextControlWithPageA4(oResult)

                            SetLayoutPrinter(oResult)
                        End Sub)

                End If
            End SyncLock

            SyncLock (oInUse)
                oInUse.Add(oResult)
            End SyncLock

            Try


                If oAvailable.Count >= 0 Then
                    SyncLock oAvailable

                        ' Walks backwards so that RemoveAt does not shift indices still to be
                        ' visited; each control left idle is removed and disposed.
                        For lngI = oAvailable.Count - 1 To 0 Step -1
                            Dim oMyOrder As clWordFileHandler.ITextControl
                            oMyOrder = oAvailable.Item(lngI)
                            oAvailable.RemoveAt(lngI)
                            oMyOrder.Dispose()
                        Next

                    End SyncLock

                End If
            Catch ex As Exception
                mdLogger.LogException("Error during cleanup", ex)

            End Try

            oResult.Create()

            Return oResult
        End Function

        ''' <summary>
        ''' Releases the thread's pool: idle controls are reset and disposed, and both lists are
        ''' emptied. Errors are logged rather than thrown.
        ''' </summary>
        Public Sub CleanupAll()
            Try
                ' Each control is reset and disposed in its own Try, so one failing control does
                ' not stop the rest from being released.
                For Each oItem In oAvailable
                    Try
                        oItem.ResetContents()
                        oItem.Dispose()
                    Catch ex As Exception
                        mdLogger.LogException("TextControlCacheEntry.CleanupAll", ex)
                        DebugBreak()
                    End Try
                Next

                SyncLock oAvailable
                    oAvailable.Clear()
                End SyncLock

                Dim ncount As Integer = oInUse.Count()

                ' In-use controls are only dropped from tracking here, not disposed.
                SyncLock oInUse

                    oInUse.Clear()

                End SyncLock

            Catch ex As Exception
                mdLogger.LogException("Error during cleanup", ex)

            End Try
        End Sub

        ''' <summary>
        ''' A control not found in oInUse is ignored, so returning the same control twice does
        ''' nothing the second time.
        ''' </summary>
        Public Sub GiveBack(tx As clWordFileHandler.ITextControl)
            If oInUse.Contains(tx) Then

                SyncLock oInUse
                    oInUse.Remove(tx)

                End SyncLock

                ' Controls that are not TxTextControlWrapper are disposed and the method returns,
                ' so the reset below runs only for TxTextControlWrapper instances.
                If (TypeOf tx Is clWordFileHandler.TxTextControlWrapper) = False Then
                    If oAvailable.Count >= 0 Then
                        tx.Dispose()
                        Return
                    End If
                    oAvailable.Add(tx)
                End If


                tx.Invoke(Sub()
                              tx.ResetContents()
                          End Sub)
            End If
        End Sub

        Friend Shared Sub SetLayoutPrinter(textControl As clWordFileHandler.ITextControl)
        End Sub
    End Class




    ''' <summary>
    ''' Uses the thread's pool under the listed conditions, otherwise the main form's control. If
    ''' the pool fails and a main form exists, the error is logged and the main form's control is
    ''' returned instead.
    ''' </summary>
    Public Shared Function TextControlFactory(Optional forceNewInstance As Boolean = False) As clWordFileHandler.ITextControl
        If forceNewInstance OrElse mdGlobals.ConsoleOnly OrElse CType(mdGlobals.MainThreadSyncContext, Control).InvokeRequired OrElse frmMain.GetInstance() Is Nothing Then
            ' The lock is on the single shared ThreadLocal object, so pool access is serialized
            ' across all threads even though each thread has its own entry.
            SyncLock (textcontrolCache)
                Try
                    Return textcontrolCache.Value.GetTextControlInstance
                Catch ex As Exception
                    mdLogger.LogException("TextControlFactory", ex)
                    DebugBreak()
                    ' With a main form present, execution leaves the Catch and falls through to
                    ' the main form's control.
                    If frmMain.GetInstance() Is Nothing Then
                        Throw New mimevel.common.Exceptions.MimevelException("TextControlFactory failed with error " & ex.Message & " and no main window available", ex)
                    End If
                End Try
            End SyncLock
        End If
        Return frmMain.GetInstance.GetTextControl().FileHandler.TextControl
    End Function

    ''' <summary>
    ''' With trackAllValues False, the ThreadLocal keeps no list of all values. On threads run by
    ''' MimevelThreadWrapper, the pool is cleaned when the thread exits.
    ''' </summary>
    Private Shared textcontrolCache As New ThreadLocal(Of TextControlCacheEntry)(Function()
                                                                                     ' Runs the first time a thread reads Value, so a
                                                                                     ' thread that never asks for a pooled control
                                                                                     ' registers no exit handler.
                                                                                     If MimevelThreadWrapper.CurrentThread IsNot Nothing Then

                                                                                         AddHandler MimevelThreadWrapper.CurrentThread.ThreadExit, Sub(sender) CleanupThreadLocalStorage(sender, MimevelThreadWrapper.CurrentThread)
                                                                                     End If
                                                                                     Return New TextControlCacheEntry
                                                                                 End Function, False)

    Public Shared Sub CleanupThreadLocalStorage(sender As Object, currentThread As MimevelThreadWrapper)
        ' Checking IsValueCreated avoids building a new empty entry, and hooking another exit
        ' handler, just to clean it.
        If textcontrolCache.IsValueCreated Then
            textcontrolCache.Value.CleanupAll()
        End If
    End Sub
    ''' <summary>
    ''' Acts only on TxServerTextControlWrapper; any other control is left untouched. Failures while
    ''' returning or disposing are swallowed.
    ''' </summary>
    Public Shared Sub TextControlDispose(tx As clWordFileHandler.ITextControl)
        If TypeOf tx Is clWordFileHandler.TxServerTextControlWrapper Then
            SyncLock (textcontrolCache)
                Try

                    ' A thread without an entry has no pool this control could be tracked in, so
                    ' the control is disposed directly.
                    If textcontrolCache.IsValueCreated Then
                        textcontrolCache.Value.GiveBack(tx)
                    Else

                        tx.Dispose()
                    End If
                Catch ex As Exception
                    'Use normal dispose 
                    SilentlyIgnoreException(ex)
                End Try
            End SyncLock

        End If
    End Sub

    Public Shared Sub InitEntryAssemblies()

        ' Both the UI and the server control classes get the assembly holding this class as their
        ' entry assembly.
        TXTextControl.TextControl.EntryAssembly = GetType(TextControlCacheEntry).Assembly
        TXTextControl.ServerTextControl.EntryAssembly = GetType(TextControlCacheEntry).Assembly

    End Sub
End Class
