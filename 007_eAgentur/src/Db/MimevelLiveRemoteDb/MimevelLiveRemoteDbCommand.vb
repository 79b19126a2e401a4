' Adapts a remote database API to the ADO.NET DbCommand contract. The synchronous Execute methods
' pass the typed connection and this command to shared functions of clDBLayerMimevelLiveRemoteDb.
' The asynchronous pair shares state through one field: BeginExecuteReader runs
' ExecuteRemoteDbApiFunction on a Task and stores its result in moBeginDataReaderResult, and
' EndExecuteReader wraps that result in a clMimevelLiveRemoteDbDataReader and clears the field.
' Each BeginExecuteReader must be matched by EndExecuteReader before the next one starts, or the
' stored result is overwritten.
Imports System.Data.Common
Imports System.Threading

Namespace Db.MimevelLiveRemoteDb
    ''' <summary>
    ''' Execution is delegated to clDBLayerMimevelLiveRemoteDb. The connection must be an
    ''' MimevelLiveRemoteDbConnection, or the DirectCast in MimevelLiveRemoteDbConnection throws.
    ''' </summary>
    Friend Class MimevelLiveRemoteDbCommand
        Inherits DbCommand

        Public Sub New(strSQL As String, conn As MimevelLiveRemoteDbConnection)
            MyBase.New()

            Me.DbConnection = conn

            Me.CommandText = strSQL
        End Sub

        Public Sub New(conn As MimevelLiveRemoteDbConnection)
            MyBase.New()

            Me.DbConnection = conn
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' This cancels only the token given to the Task in BeginExecuteReader, so a task that has
        ''' not started yet will not run. A remote call already under way, or any synchronous
        ''' Execute call, is not interrupted.
        ''' </summary>
        Public Overrides Sub Cancel()
            Me.moCancellationTokenSource.Cancel()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New MimevelLiveRemoteDbParameter
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return clDBLayerMimevelLiveRemoteDb.ExecuteDbDataReader(Me.MimevelLiveRemoteDbConnection, Me)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return clDBLayerMimevelLiveRemoteDb.ExecuteNonQuery(Me.MimevelLiveRemoteDbConnection, Me)
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return clDBLayerMimevelLiveRemoteDb.ExecuteScalar(Me.MimevelLiveRemoteDbConnection, Me)
        End Function

        Public Overrides Sub Prepare()
        End Sub

        ''' <summary>
        ''' One source is created per command and never replaced, so after Cancel every later task
        ''' built from its token is already cancelled.
        ''' </summary>
        Private moCancellationTokenSource As New CancellationTokenSource

        Private moBeginDataReaderResult As clDBLayerMimevelLiveRemoteDb.clExecuteRemoteDbApiFunctionResult

        ''' <summary>
        ''' The command that runs is moCommand, which is also the Task's state object and need not
        ''' be Me, while the connection is this command's own. The continuation runs whether the
        ''' task succeeded or faulted, and it hands the Task itself to the callback as the
        ''' IAsyncResult that EndExecuteReader expects.
        ''' </summary>
        Friend Sub BeginExecuteReader(oCallback As AsyncCallback, moCommand As DbCommand, closeConnection As CommandBehavior)

            Dim t As New Task(Sub()
                                  moBeginDataReaderResult = clDBLayerMimevelLiveRemoteDb.ExecuteRemoteDbApiFunction(MimevelLiveRemoteDbConnection, True, moCommand)
                              End Sub, moCommand, moCancellationTokenSource.Token)

            t.ContinueWith(Sub() oCallback.Invoke(t), TaskScheduler.Current)

            t.Start()

        End Sub

        ''' <summary>
        ''' This reads the stored result without waiting on the task, so it must be called after the
        ''' task has finished, as happens from the callback. Clearing the field stops a later call
        ''' from returning the same rows again.
        ''' </summary>
        Friend Function EndExecuteReader(result As IAsyncResult) As DbDataReader
            If TypeOf result Is Task Then
                Dim t As Task = DirectCast(result, Task)
                ' Only clMimevelLiveRemoteDbException is rethrown. Any other failure yields a
                ' reader over Nothing, which reads as empty.
                If t.Exception IsNot Nothing AndAlso TypeOf t.Exception.InnerException Is clMimevelLiveRemoteDbException Then
                    Throw t.Exception.InnerException
                End If
            End If

            Dim reader As New clMimevelLiveRemoteDbDataReader(moBeginDataReaderResult)
            moBeginDataReaderResult = Nothing
            Return reader
        End Function

        Public Overrides Property CommandText As String

        Public Overrides Property CommandTimeout As Integer

        Public Overrides Property CommandType As CommandType

        Protected Overrides Property DbConnection As DbConnection

        Private ReadOnly Property MimevelLiveRemoteDbConnection As MimevelLiveRemoteDbConnection
            Get
                Return DirectCast(Connection, MimevelLiveRemoteDbConnection)
            End Get
        End Property

        Private mParameters As clMimevelLiveRemoteDbParameterCollection = Nothing

        ''' <summary>
        ''' The collection is created on first access and then kept for the life of the command.
        ''' </summary>
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                If mParameters Is Nothing Then mParameters = New clMimevelLiveRemoteDbParameterCollection
                Return mParameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction

        Public Overrides Property DesignTimeVisible As Boolean

        Public Overrides Property UpdatedRowSource As UpdateRowSource
    End Class
End Namespace
