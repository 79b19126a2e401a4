''' <summary>
''' Named loggers that drop messages below their own level and pass the rest to module-level log
''' routines, tagged with the logger name. Instance caches one logger per name in a shared
''' dictionary, so the level given there takes effect only on the first call for that name;
''' afterwards it can be changed through LogLevel.
''' </summary>
Public Class clLogger
    Private mstrLoggerName As String
    Public Property LogLevel As Microsoft.Extensions.Logging.LogLevel

    Private Shared AllLoggers As New Dictionary(Of String, clLogger)

    Public Shared Function Instance(strLoggerName As String, Optional nCustomLogLevel As Microsoft.Extensions.Logging.LogLevel = Microsoft.Extensions.Logging.LogLevel.Trace) As clLogger
        Dim logger As clLogger = Nothing
        If (AllLoggers.TryGetValue(strLoggerName, logger) = False) Then
            logger = New clLogger(strLoggerName, nCustomLogLevel)
            AllLoggers.Add(strLoggerName, logger)
        End If
        Return logger
    End Function

    ''' <summary>
    ''' Constructing directly bypasses the cache, so such a logger is not returned by Instance.
    ''' </summary>
    Public Sub New(strLoggerName As String, Optional nCustomLogLevel As Microsoft.Extensions.Logging.LogLevel = Microsoft.Extensions.Logging.LogLevel.Trace)
        mstrLoggerName = strLoggerName
        Me.LogLevel = nCustomLogLevel
    End Sub

    Public Sub Debug(strMessage As String)
        ' Lower LogLevel values are more verbose: at Warning (3), Debug (1) and Info (2) are
        ' dropped and Warn and Err pass; None (6) silences every method.
        If Me.LogLevel <= Microsoft.Extensions.Logging.LogLevel.Debug Then
            ' Debug output goes through the same info routine as Info.
            LogInfo(mstrLoggerName, strMessage, Nothing)
        End If
    End Sub

    Public Sub Info(strMessage As String)
        If Me.LogLevel <= Microsoft.Extensions.Logging.LogLevel.Information Then
            LogInfo(mstrLoggerName, strMessage, Nothing)
        End If
    End Sub

    Public Sub Warn(strMessage As String)
        If Me.LogLevel <= Microsoft.Extensions.Logging.LogLevel.Warning Then
            LogWarning(mstrLoggerName, strMessage, Nothing)
        End If
    End Sub

    Public Sub Err(strMessage As String)
        If Me.LogLevel <= Microsoft.Extensions.Logging.LogLevel.Error Then
            LogError(mstrLoggerName, strMessage, Nothing)
        End If
    End Sub

    Public Sub Err(strMessage As String, ex As Exception)
        If Me.LogLevel <= Microsoft.Extensions.Logging.LogLevel.Error Then
            ' This overload forwards the exception as well as the message.
            LogException(mstrLoggerName, strMessage, ex)
        End If
    End Sub
End Class
