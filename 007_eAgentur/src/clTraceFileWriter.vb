Imports System.IO

''' <summary>
''' Classic eAgentur-style File Logger, which writes simple text, including timestamp and newline as the end of every trace message.
''' Used extensively throughout the application.
''' Consider using the <see cref="clLogger"/>-Class instead.
''' </summary>
Public Class clTraceFileWriter
    Implements IDisposable

    Dim oTraceFile As StreamWriter

    Dim strFileName As String

    Dim lStarttime As Integer

    Dim bOpenCloseEachLine As Boolean

    ''' <summary>
    ''' Supply a filename to use as traces.log or just to log errors to.
    ''' </summary>
    ''' <param name="path">If empty, a log file named after the process is written to the application directory. Otherwise it should be the full path to the log file.</param>
    Public Sub New(path As String)
        Call Initialize(path)
    End Sub

    Private Sub Initialize(path As String)
        If Not String.IsNullOrEmpty(path) Then
            strFileName = path
        Else
            strFileName = CommandLine.ApplicationDir & IO.Path.DirectorySeparatorChar & IO.Path.GetFileNameWithoutExtension(System.Reflection.Assembly.GetEntryAssembly.Location) & ".log"
        End If

        ' An existing log is deleted, so each writer starts a new file even though it is
        ' opened for Append.
        If FileExist(strFileName) Then
            Kill(strFileName)
            Console.WriteLine("Writing Traces to file " & strFileName)
        End If
        bOpenCloseEachLine = False
        ' FileShare.ReadWrite lets other processes open the log while it is being written.
        oTraceFile = New StreamWriter(New FileStream(strFileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
        ' bOpenCloseEachLine is False here, so AutoFlush is on and every line reaches the file
        ' at once.
        oTraceFile.AutoFlush = Not bOpenCloseEachLine

        lStarttime = RightNow()

        Call Trace2File("Start: " & Format(Now, "HH:mm:ss dd.MM.yyyy", Nothing))
        Call Trace2File("-----------------------------------------------------------")

    End Sub


    Public Sub Trace2File(strOut As String, Optional strOut2 As String = "")

        If bOpenCloseEachLine Then
            oTraceFile.Flush()
        End If
        Try
            ' The lock keeps lines written by several threads from interleaving.
            SyncLock oTraceFile
                ' The first column is the elapsed time since start, e.g. 1234567 gives "01 234
                ' 567". CR/LF in messages is replaced by spaces, so each trace stays on one
                ' line.
                oTraceFile.WriteLine(Format(RightNow() - lStarttime, "00 000 000", Nothing) & vbTab & Replace(strOut, vbNewLine, " ", StringComparison.InvariantCulture) & vbTab & Replace(strOut2, vbNewLine, " ", StringComparison.InvariantCulture))
            End SyncLock
        Catch ex As Exception
            ' Write failures are swallowed, so tracing never throws to the caller.
            Call SilentlyIgnoreException(ex)
        End Try

        If bOpenCloseEachLine Then
            oTraceFile.Flush()
        End If


    End Sub

#Region "IDisposable Support"

    Private Sub Dispose(ByVal disposing As Boolean)


        If Not bOpenCloseEachLine AndAlso oTraceFile IsNot Nothing Then
            oTraceFile.Dispose()
        End If

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
