' Provides a named tracer whose level comes from the semicolon-separated debug flags, with an
' optional timed trace for Using blocks. Info, Warn and Debug prefix the name and forward to
' TraceDebug when the level allows. A warn entry lets all three write, info lets Info and Debug
' write, and with no entry the level stays 0, so only Debug writes.
Imports eAgentur.mdTracer

''' <summary>
''' Log Statements die nur in Debug Mode aktiviert sind
''' </summary>
Public Class clTracer
    Implements IDisposable

    Public ReadOnly LogLevel As enLogLevel
    Private mstrName As String

    Friend Sub New(strName As String)
        ' Entries look like LOG_name=level. A later match overrides an earlier one, and an unknown
        ' level word leaves the level unchanged.
        Dim strDebugItems() As String = Settings.DBProps.DebugFlags.Value.Split(“;”)
        mstrName = strName

        For Each strItem As String In strDebugItems
            If strItem.StartsWith(“LOG_” & strName & “=”) Then
                Select Case strItem.Split(“=”)(1)
                    Case “info”
                        LogLevel = enLogLevel.Information
                    Case “warn”
                        LogLevel = enLogLevel.Warning
                    Case “debug”
                        LogLevel = enLogLevel.Debug
                    Case Else
                End Select
            End If
        Next
    End Sub

    Private moTimedTrace As IDisposable

    ''' <summary>
    ''' Für Using-Blöcke: protokolliert den Abschnitt strName mit seinen Argumenten und dessen Dauer
    ''' (mdTracer.TraceTimed) bis Dispose.
    ''' </summary>
    Friend Sub New(strName As String, strArg1 As String, strArg2 As String)
        Me.New(strName)
        ' The timed trace starts here and stays open until Dispose.
        moTimedTrace = TraceTimed(strName, strArg1, strArg2)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The null-conditional call covers the single-argument constructor and repeated Dispose
        ' calls.
        moTimedTrace?.Dispose()
        moTimedTrace = Nothing
    End Sub

    Public Sub Info(strMessage As String)
        If LogLevel >= enLogLevel.Information Then
            TraceDebug(mstrName & “:” & strMessage)
        End If
    End Sub
    Public Sub Warn(strMessage As String)
        If LogLevel >= enLogLevel.Warning Then
            TraceDebug(mstrName & “:” & strMessage)
        End If
    End Sub

    Public Sub Debug(strMessage As String)
        If LogLevel >= enLogLevel.Debug Then
            TraceDebug(mstrName & “:” & strMessage)
        End If
    End Sub

    ''' <summary>
    ''' Order matters, because the methods compare with &gt;= and a higher value lets more of them
    ''' write.
    ''' </summary>
    Public Enum enLogLevel
        Debug = 0
        Information = 1
        Warning = 2
    End Enum
End Class
