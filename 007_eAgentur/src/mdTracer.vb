' Collects diagnostic trace entries into a fixed ring buffer of 5000 slots and passes each one to
' registered listeners, an optional trace file and the TraceLogger delegate. The Trace overloads
' build clTrace or clTraceTimed objects and hand them to Trace(oTrace), which is the single point
' that writes the buffer and fans out. Timed traces are used in a Using block, and disposing them
' measures elapsed milliseconds against the long-running threshold. GetTraceBuffer reads the ring
' back oldest first, and the SQL parameter helpers wrap parameter declares in a marked comment
' that GetParamsFromTrace can cut out again.
Imports Microsoft.Extensions.Logging
Imports System.Data.Common

'------------------------------------------------------------------------------
' S I M P L E   D I A G T O O L
'------------------------------------------------------------------------------
Public Module mdTracer
    ''' <summary>
    ''' Optional sink receiving level, element and message of every entry that reaches
    ''' Trace(oTrace); it is called with the null-conditional operator, so leaving it unset is
    ''' allowed.
    ''' </summary>
    Public TraceLogger As Action(Of LogLevel, String, String)
    Public TraceToFile As Boolean = False
    Private mstrTraceToFilePath As String = Nothing
    Public EnableTraceCollection As Boolean = True
    ''' <summary>
    ''' Cached threshold in milliseconds, filled on first read once database settings are ready.
    ''' </summary>
    Private mlLongRunningStatementLogging As Long? = Nothing
    Friend Sub Dispose()
        If oFileWriter IsNot Nothing Then
            oFileWriter.Dispose()
            oFileWriter = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns 1000 without caching while DB settings are not ready, so the configured value is
    ''' picked up on a later call once they are.
    ''' </summary>
    Public ReadOnly Property LongRunningStatementLogging As Long
        Get
            If Not mlLongRunningStatementLogging.HasValue Then
                If Not Settings.DBSettingsReady Then Return 1000 '-> Settings hier selbst bei HTTP-API vorhanden
                mlLongRunningStatementLogging = Settings.DBProps.LongRunningStatementLogging.Value
            End If
            Return mlLongRunningStatementLogging.Value
        End Get
    End Property
    ''' <summary>
    ''' The Using block disposes the writer held before the assignment; a Nothing writer is skipped,
    ''' and the new writer stays in oFileWriter.
    ''' </summary>
    Public WriteOnly Property TraceToFilePath As String
        Set(value As String)
            Using oFileWriter
                mstrTraceToFilePath = value
                oFileWriter = New clTraceFileWriter(mstrTraceToFilePath)
            End Using
        End Set
    End Property
    Private moTracer As New List(Of ITraceListener)
    ''' <summary>
    ''' Registering a listener also switches TraceWindowVisible on, because Trace(oTrace) only
    ''' notifies listeners while that flag is set.
    ''' </summary>
    Public Sub AddTracer(oList As ITraceListener)
        moTracer.Add(oList)
        TraceWindowVisible = moTracer.Count > 0
    End Sub

    Public Sub RemoveTracer(oList As ITraceListener)
        moTracer.Remove(oList)
        TraceWindowVisible = moTracer.Count > 0
    End Sub
    Public Function FormatParamsForTracing(oSqlParams As IEnumerable(Of DbParameter)) As String
        If oSqlParams Is Nothing Then Return String.Empty
        Dim sb As New Text.StringBuilder
        sb.Append(vbCrLf)
        sb.Append(cstrParamTraceMarker)
        sb.Append(vbCrLf)
        sb.Append(mdTools.GetDeclaresForParameters(oSqlParams))
        sb.Append(vbCrLf & "*/")
        Return sb.ToString
    End Function
    Public Function GetParamsFromTrace(strSQL As String) As String
        Const cstrMarkerEnd As String = "*/"
        Dim nFrom = strSQL.IndexOf(cstrParamTraceMarker)
        If nFrom < 0 Then Return String.Empty
        Dim nTo = strSQL.IndexOf(cstrMarkerEnd, nFrom + cstrParamTraceMarker.Length)
        If nTo < 0 Then Return String.Empty
        Return strSQL.Substring(nFrom + cstrParamTraceMarker.Length, nTo - (nFrom + cstrParamTraceMarker.Length))
    End Function
    ''' <summary>
    ''' Ring buffer capacity; nTracePointer is the next slot to write, and oTraceBuffer keeps the
    ''' newest 5000 entries.
    ''' </summary>
    Private Const cnBufferSize As Integer = 5000
    Private nTracePointer As Integer
    Private oTraceBuffer(cnBufferSize - 1) As clTrace

    ''' <summary>
    ''' The DirectCast holds because Trace(oTrace) returns the object it was given; disposing the
    ''' result runs Done and may log a long-running call.
    ''' </summary>
    Public Function TraceTimed(strFunction As String, strArg1 As String, oSqlParams As IEnumerable(Of DbParameter)) As IDisposable 'Rückgabe von using (Trace(...))
        If Not EnableTraceCollection Then Return mdTools.clDummyDisposable.Instance
        Return DirectCast(
                Trace(New clTraceTimed(strFunction, {strArg1, FormatParamsForTracing(oSqlParams)})),
                clTraceTimed)
    End Function

    Public Function TraceTimed(strFunction As String, Optional strArg1 As String = "", Optional strArg2 As String = "") As IDisposable 'Rückgabe von using (Trace(...))
        If Not EnableTraceCollection Then Return mdTools.clDummyDisposable.Instance
        Return DirectCast(
            Trace(New clTraceTimed(strFunction, {strArg1, strArg2})),
            clTraceTimed)
    End Function

    ''' <summary>
    ''' Tracing, but only, if it is ""EnableDebugTimer(DebugFlagname) = True"" in the XConfig Debug Section
    ''' </summary>
    Public Function TraceTimedDebug(strDebugFlagName As String, strFunction As String, Optional strArg1 As String = "", Optional strArg2 As String = "") As IDisposable 'Rückgabe von using (Trace(...))
        If Not EnableTraceCollection Then Return mdTools.clDummyDisposable.Instance
        If Not IsDebugFlagTrue(strDebugFlagName, False) Then
            Return mdTools.clDummyDisposable.Instance
        End If
        Return Trace(New clTraceTimed(strFunction, {strArg1, strArg2}))
    End Function
    Public Function Trace(strFunction As String, Optional strArg1 As String = "", Optional strArg2 As String = "") As clTrace
        ' Callers of this overload must handle Nothing when collection is disabled, unlike the
        ' LogLevel overload, which returns the shared dummy.
        If Not EnableTraceCollection Then Return Nothing '-> Darf alles andere nicht beeinflussen, Legacy-Application eAgentur.TRACE() wirft eine Exception, wenn Nothing zurückgegeben wird!
        Return Trace(New clTrace(strFunction, {strArg1, strArg2}))
    End Function

    Public Function Trace(nLevel As LogLevel, strFunction As String, Optional strArg1 As String = "", Optional strArg2 As String = "") As clTrace
        'Errors will ever be traced, don't care EnableTraceCollection
        Select Case nLevel
            ' Warnings, errors and critical entries go to System.Diagnostics.Trace before the
            ' EnableTraceCollection check, so they are written even when collection is off.
            Case LogLevel.Warning
                Diagnostics.Trace.TraceWarning(String.Format("{0} {1} {2}", strFunction, strArg1, strArg2))
            Case LogLevel.Error, LogLevel.Critical
                Diagnostics.Trace.TraceError(String.Format("{0} {1} {2}", strFunction, strArg1, strArg2))
        End Select
        If Not EnableTraceCollection Then Return clTrace.DummyInstance '-> Darf alles andere nicht beeinflussen, Legacy-Application eAgentur.TRACE() wirft eine Exception, wenn Nothing zurückgegeben wird!
        Return Trace(New clTrace(nLevel, strFunction, {strArg1, strArg2}))
    End Function

    ''' <summary>
    ''' All trace paths end here; EnableTraceCollection is not checked, so a caller passing an
    ''' object directly is always buffered.
    ''' </summary>
    Public Function Trace(oTrace As clTrace) As clTrace
        Dim nIX As Integer
        Try
            SyncLock oTraceBuffer
                ' The slot index comes from IncAfter on the shared pointer inside the lock;
                ' resetting the pointer once it equals cnBufferSize makes the next write start
                ' over at slot 0 and overwrite the oldest entry.
                nIX = IncAfter(nTracePointer, 1)
                Dim oInserted = oTraceBuffer(nIX)
                oTraceBuffer(nIX) = oTrace
                If nTracePointer = cnBufferSize Then nTracePointer = 0
            End SyncLock
            ' Entries whose Element is empty, including disposed ones, are buffered but not sent
            ' to listeners.
            If TraceWindowVisible AndAlso Not oTrace.IsEmpty Then
                For Each x As ITraceListener In moTracer
                    x.AddTrace(oTrace)
                Next
            End If
            If TraceToFile Then
                WriteTraceToFile(oTrace.Message)
            End If
            TraceLogger?.Invoke(oTrace.Level, oTrace.Element, oTrace.Message)
        Catch ex As Exception 'Never allow traceerrors to break the code
        End Try
        Return oTrace
    End Function

    Public Sub WriteTraceToFile(message As String)
        If TraceToFile Then
            ' Creates the writer lazily from the last path set through TraceToFilePath.
            If oFileWriter Is Nothing Then oFileWriter = New clTraceFileWriter(mstrTraceToFilePath)
            oFileWriter.Trace2File(message, "")
        End If
    End Sub

    ''' <summary>
    ''' Script entries are prefixed "Script module.function" and then forwarded to
    ''' ScriptTraceDelegate with both arguments joined by a space.
    ''' </summary>
    Public Sub ScriptTrace(strModule As String, strFunction As String, Optional strArg1 As String = "", Optional strArg2 As String = "")
        'Always with logging, don't give script access to EnableTraceCollection
        Trace("Script " & strModule & "." & strFunction, strArg1, strArg2)
        If ScriptTraceDelegate IsNot Nothing Then
            ScriptTraceDelegate(strModule, strFunction, strArg1 & " " & strArg2)
        End If
    End Sub

    Public Delegate Sub DelegateScriptTrace(strModule As String, strFunction As String, strArg As String)
    Public ScriptTraceDelegate As DelegateScriptTrace

    Private oFileWriter As clTraceFileWriter

    <Obsolete("use LogException or Trace(LogLevel.Error, ...)")>
    Public Sub TraceErr(strMessage As String)
        TraceErr("TraceErr", strMessage)
    End Sub
    <Obsolete("use LogException or Trace(LogLevel.Error, ...)")>
    Public Sub TraceErr(strErrorCategory As String, strMessage As String)
        'Sentinel: Trace-Collection is not deactivated by EnableTraceCollection, because it is essential for the user
        Trace(LogLevel.Error, strErrorCategory, strMessage)
    End Sub

    ''' <summary>
    ''' Stores the full exception text, stack trace included, as the message.
    ''' </summary>
    Public Sub TraceError(strErrorCategory As String, ex As Exception)
        Trace(LogLevel.Error, strErrorCategory, ex.ToString)
    End Sub

    ''' <summary>
    ''' The text becomes the Element of the entry and Message stays empty; the same holds for
    ''' TraceInfo, TraceDebug and TraceFatal.
    ''' </summary>
    Public Sub TraceWarn(strMessage As String)
        'Sentinel: Trace-Collection is not deactivated by EnableTraceCollection, because it is essential for the user
        Trace(LogLevel.Warning, strMessage)
    End Sub

    Public Sub TraceInfo(strMessage As String)
        'Sentinel: Trace-Collection is not deactivated by EnableTraceCollection, because it is essential for the user
        Trace(LogLevel.Information, strMessage)
    End Sub

    Public Sub TraceDebug(strMessage As String)
        'Sentinel: Trace-Collection is not deactivated by EnableTraceCollection, because it is essential for the user
        Trace(LogLevel.Debug, strMessage)
    End Sub

    Public Sub TraceFatal(strMessage As String)
        'Sentinel: Trace-Collection is not deactivated by EnableTraceCollection, because it is essential for the user
        Trace(LogLevel.Critical, strMessage)
    End Sub
    ''' <summary>
    ''' One trace entry holding level, element, message and start time; UsedTime is filled only by
    ''' Done.
    ''' </summary>
    Public Class clTrace
        Implements IDisposable
        Public Property Level As LogLevel = LogLevel.Debug
        Public Property Element As String
        Public Property Message As String
        ''' <summary>
        ''' Milliseconds since midnight of the local clock at construction.
        ''' </summary>
        Public Property Start As Double
        Public ReadOnly Property StartTime() As String
            Get
                ' The offset from StartTimestamp is turned into ticks (10000 per millisecond); an
                ' offset of 3723004 ms prints as "0102 03 004".
                Return New DateTime(CLng(Start - StartTimestamp) * 10000L).ToString("HHmm ss fff")
            End Get
        End Property
        Public Property UsedTime As Long?
        Public Sub New(strFunc As String, arrMessage() As String)
            Me.Element = strFunc
            Message = String.Join(" ", arrMessage).Trim
            Start = Now.TimeOfDay.TotalMilliseconds
        End Sub
        Public Sub New(nLevel As LogLevel, strFunc As String, arrMessage() As String)
            Me.Level = nLevel
            Element = strFunc
            Message = String.Join(" ", arrMessage).Trim
            Start = Now.TimeOfDay.TotalMilliseconds
        End Sub
        ''' <summary>
        ''' Sets UsedTime and logs through mdLogger when it exceeds the threshold, unless the
        ''' message contains "WARNLONGRUN".
        ''' </summary>
        Public Sub Done()
            If Not disposedValue Then
                UsedTime = CLng(Now.TimeOfDay.TotalMilliseconds - Start)
                If UsedTime > LongRunningStatementLogging Then
                    If String.IsNullOrEmpty(Message) OrElse Not Message.Contains("WARNLONGRUN") Then
                        mdLogger.LogInfo(NameOf(mdTracer),
                            "Long running clTraceTimed: Function " & Element & ". Time=" & UsedTime & " ms", Message)
                    End If
                End If
            End If
        End Sub
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return String.IsNullOrEmpty(Element)
            End Get
        End Property
        Private disposedValue As Boolean

        ''' <summary>
        ''' Clearing Element makes IsEmpty true, so a disposed entry is no longer passed to
        ''' listeners.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    Element = Nothing
                    Message = Nothing
                End If
                disposedValue = True
            End If
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
        ''' <summary>
        ''' Shared entry returned when collection is off, so callers of the LogLevel overload never
        ''' receive Nothing.
        ''' </summary>
        Private Shared moDummyInstance As New clTrace(LogLevel.None, "Dummy Log Entry", New String() {})
        Friend Shared Function DummyInstance() As clTrace
            Return moDummyInstance
        End Function
    End Class
    Public Class clTraceTimed
        Inherits clTrace
        Public Sub New(strFunc As String, arrMessage() As String)
            MyBase.New(strFunc, arrMessage)
        End Sub
        ''' <summary>
        ''' Disposal only calls Done and does not call the base, so Element and Message stay set and
        ''' disposedValue stays False.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            Done()
        End Sub
    End Class
    Private Const cstrParamTraceMarker As String = "/*SQL Parameters: "

    ''' <summary>
    ''' Public, so it can be set apart from the listener count that AddTracer and RemoveTracer
    ''' write.
    ''' </summary>
    Public TraceWindowVisible As Boolean = False
    Public Interface ITraceListener
        Sub AddTrace(trace As clTrace)
    End Interface


    ''' <summary> Erhalten der Logbuchdaten </summary>
    Public Function GetTraceBuffer() As clTrace()
        Dim nStartPtr As Integer = nTracePointer
        ' While the buffer has not wrapped, the slot at the pointer is Nothing and only slots 0 to
        ' pointer-1 are used; otherwise all 5000 are. A pointer of 0 on an empty buffer gives
        ' nCount -1 and an empty array.
        Dim nCount As Integer = (If(oTraceBuffer(nStartPtr) Is Nothing, nStartPtr, cnBufferSize)) - 1
        Dim ReturnValue(nCount) As clTrace
        For ix = 0 To nCount
            Dim nIx1 = ix + nStartPtr
            ' Indexes wrap around so the result runs oldest first; when full with pointer 10, the
            ' result starts at slot 10, slot 4999 lands at position 4989, and slot 0 follows at
            ' position 4990.
            nIx1 -= If(nIx1 > nCount, nCount + 1, 0)
            ReturnValue(ix) = oTraceBuffer(nIx1)
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' A failed assertion is only logged as an error and does not throw.
    ''' </summary>
    Friend Sub DebugAssert(bAsserted As Boolean, strMessage As String)
        If Not bAsserted Then
            LogError("Assertion failed", strMessage, Nothing)
        End If
    End Sub

End Module
