' Sends log entries of several severities through one private path: each entry goes to mdTracer,
' and then, when DBLayer and the data engine are ready, it is inserted as a row into
' Config_SL_Systemlog. The public helpers pick a LogLevel and forward the call, and the exception
' helpers also show or print the error. The module keeps a lazily created "SysLog" connection, a
' reentrancy counter that both private methods raise, and the last verbose text, which is used to
' collapse repeats.
Imports eAgentur.xtbl
Imports Microsoft.Extensions.Logging
Imports System.Data.Common
Imports System.Threading

Public Module mdLogger

    Private gmSyslogDbConnection As clDataEngine

    Public SyslogReentrancyCounter As Integer = 0

    ''' <summary>
    ''' Indexed by the LogLevel value (Trace=0 … Critical=5), so LogError writes "ERROR" and
    ''' LogFatal (Critical) writes "SEVERE_ERROR". The friendly array below uses the same order.
    ''' </summary>
    Private garrSyslogSeverityStrings As String() = {"TRACE", "DEBUG", "INFO", "WARN", "ERROR", "SEVERE_ERROR", "FATAL_ERROR", "EXCEPTION", "FATAL_EXCEPTION", "SECURITY_ERROR"}
    Public garrSyslogSeverityFriendlyStrings As String() = {"Trace", "Debug", "Info", "Warnung", "Fehler", "Schwerer Fehler", "Sehr schwerer Fehler", "Ablauffehler", "Schwerer Ablauffehler", "Sicherheitsfehler"}

    ''' <summary>
    ''' Together with the next field, this lets SyslogWriter replace a verbose text that matches the
    ''' previous one with a repeat counter.
    ''' </summary>
    Private mstrLastVerboseMessage As String = Nothing
    Private mnVerboseMessageRepeatCount As Integer = 0

    Public Sub LogAuditEvent(strMessage As String, Optional strVerboseMessage As String = Nothing)
        LogToSyslog(LogLevel.Information, "Audit", strMessage, strVerboseMessage)
    End Sub

    Public Sub LogInfo(strSubSystem As String, strMessage As String, Optional strVerboseMessage As String = Nothing)
        LogToSyslog(LogLevel.Information, strSubSystem, strMessage, strVerboseMessage)
    End Sub

    Public Sub LogFatal(strSubSystem As String, strMessage As String, Optional strVerboseMessage As String = Nothing)
        LogToSyslog(LogLevel.Critical, strSubSystem, strMessage, strVerboseMessage)
    End Sub

    Public Sub LogError(strSubSystem As String, strMessage As String, Optional strVerboseMessage As String = Nothing)
        LogToSyslog(LogLevel.Error, strSubSystem, strMessage, strVerboseMessage)
    End Sub

    Public Sub LogWarning(strSubSystem As String, strMessage As String, Optional strVerboseMessage As String = Nothing)
        LogToSyslog(LogLevel.Warning, strSubSystem, strMessage, strVerboseMessage)
    End Sub

    Public Sub LogException(ex As Exception)
        LogException(ex.Source, Nothing, ex)
    End Sub

    Public Sub LogException(strSubSystem As String, ex As Exception)
        LogException(strSubSystem, Nothing, ex)
    End Sub

    Public Sub LogException(strSubSystem As String, strDetails As String, ex As Exception)
        ' The summary is "details: message" only when details are non-empty. The full ex.ToString,
        ' stack included, goes in as the verbose message.
        LogToSyslog(LogLevel.Error, strSubSystem, If(IsNotEmpty(strDetails), strDetails & ": " & ex.Message, ex.Message), ex.ToString)
        Try
            If Not ConsoleOnly AndAlso IsDebugFlagTrue("ENABLE_103276_SHOW_ERRORS_IN_STATUSBAR", DebugMode(True)) Then
                mdTools.ShowMessage("Ein Programmablauffehler wurde erkannt und protokolliert: " & ex.Message)
            Else
                Console.WriteLine($"Exception {ex.Message} in {strSubSystem}: {strDetails}{vbCrLf}{ex}")
            End If
        Catch ex2 As Exception
            SilentlyIgnoreException(ex2)
        End Try
    End Sub

    Public Sub SilentlyIgnoreException(ex As Exception)
        mdTracer.TraceInfo("Ignored exception: " & ex.ToString)
    End Sub

    Private Sub LogToSyslog(nSeverity As LogLevel, strSubSystem As String, strMessage As String, Optional strVerboseMessage As String = Nothing)
        mdTracer.Trace(nSeverity, strSubSystem, strMessage, strVerboseMessage)
        ' A message containing this code is traced but never written to the database.
        If Not strMessage.Contains("0x80131904") AndAlso DBLayer IsNot Nothing AndAlso clSystemBoot.IsDataEngineInitialized Then
            Try
                ' The counter goes up before the depth check, and the Finally lowers it again even
                ' on the early Exit Sub, so the count stays balanced.
                Dim nCnt = Interlocked.Increment(SyslogReentrancyCounter)
                ' The lookup is inside the Try, so a level beyond the ten entries ends in the
                ' Catch instead of reaching the caller.
                Dim strSeverity As String = garrSyslogSeverityStrings(nSeverity)
                If nCnt > 10 Then
                    Exit Sub 'ne, viel zu kompliziert
                End If
                ' Created once and reused for every later entry. The Catch clears it so that the
                ' next call builds a new one.
                If gmSyslogDbConnection Is Nothing Then
                    gmSyslogDbConnection = mdGlobals.DataEngineFactory("SysLog")
                End If
                SyslogWriter(gmSyslogDbConnection.ExecLayer, strSeverity, strSubSystem, strMessage, strVerboseMessage, GetSysLogUser())
                Exit Sub
            Catch ex2 As Exception
                System.Diagnostics.Trace.TraceError("error in LogToSyslog: " & ex2.ToString)
                Try 'toeten, egal ob connected oder nicht ...
                    gmSyslogDbConnection.ExecLayer.Dispose()
                    gmSyslogDbConnection = Nothing
                Catch
                End Try
            Finally
                Interlocked.Decrement(SyslogReentrancyCounter)
            End Try
        End If
    End Sub

    Private Sub SyslogWriter(oExecLayer As clExecLayer, strSeverity As String, strSubSystem As String, strMessage As String, strVerboseMessage As String, strUser As String)
        ' During shutdown, with an invalid UDL, or on WebPostgres, the entry stays only in the
        ' trace written earlier.
        If clSystemBoot.IsShuttingDown OrElse Not clSystemBoot.IsUDLValid OrElse DBLayer.WebPostgres Then Exit Sub
        If oExecLayer Is Nothing Then
            mdTools.ShowError($"{strSubSystem} {strMessage} {strVerboseMessage}")
            Exit Sub
        End If

        ' Only long timeout texts are shortened. For example, 25000 chars keep their first and
        ' last 5000, with " REMOVED 15000 chars for briefness " in between.
        If strVerboseMessage?.Length > 10000 AndAlso (strMessage = "Timeout expired.  The timeout period elapsed prior to completion of the operation or the server is not responding." OrElse _
                                                      strMessage = "SQL Timeout") Then strVerboseMessage = strVerboseMessage.Substring(0, 5000) & "..." & vbCrLf & " REMOVED " & (strVerboseMessage.Length - 10000) & " chars for briefness " & vbCrLf & " ..." & vbCrLf & strVerboseMessage.Substring(strVerboseMessage.Length - 5000)

        ' The stored text is the replaced one, so with A, A, A the output is A, then "repeated 1
        ' times", then A again, because A no longer equals the stored counter text.
        If mstrLastVerboseMessage = strVerboseMessage Then
            mnVerboseMessageRepeatCount += 1
            strVerboseMessage = $"last message repeated {mnVerboseMessageRepeatCount} times"
        Else
            mnVerboseMessageRepeatCount = 0
        End If

        mstrLastVerboseMessage = strVerboseMessage

        strSubSystem = MakeText(strSubSystem)

        ' A subsystem longer than 250 chars is cut to fit, and its full text is first appended to
        ' the verbose message so none of it is lost.
        If strSubSystem.Length > 250 Then
            strVerboseMessage &= If(IsNotEmpty(strVerboseMessage), ControlChars.NewLine, "") & "SUBSYSTEM: " & strSubSystem
            strSubSystem = strSubSystem.Substring(0, 250)
        End If

        Try
            ' LogToSyslog has already added one, so a top-level entry reaches 2 here. At the third
            ' nested level the count reaches 6 and the entry is dropped.
            Dim nCnt = Interlocked.Increment(SyslogReentrancyCounter)
            If nCnt > 5 Then Exit Sub 'ne, viel zu kompliziert
            If Not clSystemBoot.IsDataEngineInitialized Then Exit Sub
            Dim arrParams As New List(Of DbParameter)
            arrParams.Add(DBLayer.NewParameter("@Severity", strSeverity))
            arrParams.Add(DBLayer.NewParameter("@Subsystem", strSubSystem))
            ' A null message or verbose text is stored as a database NULL.
            arrParams.Add(DBLayer.NewParameter("@Message", If(CObj(strMessage), DBNull.Value)))
            arrParams.Add(DBLayer.NewParameter("@VerboseMessage", If(CObj(strVerboseMessage), DBNull.Value)))
            ' "System" is the last value handed to Coalesce.
            arrParams.Add(DBLayer.NewParameter("@Owner", Coalesce({SL.Table.DefaultOwner(), "System"})))
            arrParams.Add(DBLayer.NewParameter("@Created", Date.Now))
            arrParams.Add(DBLayer.NewParameter("@CreatedBy", strUser))
            arrParams.Add(DBLayer.NewParameter("@ReplicationDate", DBNull.Value))
            ' SL_Changed is always the literal 1, and the final True is passed on to
            ' ExecuteWithParametersNoTrace.
            oExecLayer.ExecuteWithParametersNoTrace("INSERT INTO Config_SL_Systemlog ( SL_Severity, SL_Subsystem, SL_Message, SL_VerboseMessage, SL_Owner," &
                                                    vbTab & "SL_Changed, SL_Created, SL_CreatedBy, SL_ReplicationDate ) " &
                                                    " VALUES" &
                                                    vbTab & "( @Severity,   @Subsystem,   @Message,   @VerboseMessage,   @Owner," &
                                                    vbTab & vbTab & "1,          @Created,   @CreatedBy,   @ReplicationDate   )", arrParams, True)
        Catch ex2 As Exception
            ' Newlines are replaced so the failure fits on one trace line. The exception is not
            ' thrown again.
            TraceErr($"EXCEPTION in LogToSyslog {ex2.ToString.Replace(ControlChars.NewLine, " => ")}")
        Finally
            Interlocked.Decrement(SyslogReentrancyCounter)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the ID of the logged-in User when there is one, otherwise the OS user name with its
    ''' domain.
    ''' </summary>
    Private Function GetSysLogUser() As String
        If User IsNot Nothing Then
            Return User.UserID
        Else
            Return GetUserNameWithDomain()
        End If
    End Function
End Module
