' Wraps one Socket.IO client connection for sending events and receiving replies as JSON arrays.
' Init configures the options and a proxy-aware HttpClient, subscribes to every incoming event and
' connection event, then starts connecting on the thread pool without waiting. Incoming events and
' send acknowledgements are passed on through MessageReceived. Query instead returns the
' acknowledgement to the caller. Connected is written only by the connection handlers. Close
' disposes the socket.
Imports System.Threading
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq
Imports SocketIO.Core
Imports SocketIOClient

Public Class clSocketIOClient

    ''' <summary>
    ''' The single socket of this instance. It is created in Init and used by Send, Query and Close.
    ''' </summary>
    Dim taskWebsocket As SocketIOClient.SocketIO

    ''' <summary>
    ''' Uses the fixed backoffice socket path and sends the live-sync API key from the settings as
    ''' an x-api-key header.
    ''' </summary>
    Public Sub New(ByVal strServerUrl As String)
        Init(strServerUrl, "/backoffice/api/v1/socket", New Dictionary(Of String, String) From {
             {"x-api-key", mdGlobals.Settings.DBProps.MimevelLiveSyncApiKey.Value}
             })
    End Sub

    Public Sub New(ByVal strServerUrl As String, ByVal strPath As String, ByVal oExtraHeaders As Dictionary(Of String, String))
        Init(strServerUrl, strPath, oExtraHeaders)
    End Sub

    Private Sub Init(ByVal strServerUrl As String, ByVal strPath As String, ByVal oExtraHeaders As Dictionary(Of String, String))

        Dim serverName As String = strServerUrl
        ' EIO = 4 selects Engine.IO protocol version 4. AutoUpgrade allows the transport to move
        ' from polling to WebSocket.
        Dim socketOptions As SocketIOOptions = New SocketIOOptions() With {
                .AutoUpgrade = True,
                .EIO = 4,
                .ExtraHeaders = oExtraHeaders,
                .Path = strPath
        }

        taskWebsocket = New SocketIOClient.SocketIO(serverName, socketOptions)
        ' Replaces the library's HttpClient so HTTP traffic goes through the proxy that GetProxy
        ' returns for the server URL.
        taskWebsocket.HttpClient = New System.Net.Http.HttpClient(New System.Net.Http.HttpClientHandler With {.Proxy = mdEService.GetProxy(New Uri(serverName))})

        ' Every server event is forwarded with its payload parsed as a JSON array. If parsing
        ' fails, listeners receive a one-element array holding the exception text instead.
        taskWebsocket.OnAny(Sub(ByVal eventName As String, ByVal response As SocketIOClient.SocketIOResponse)
                                Try
                                    RaiseEvent MessageReceived(eventName, JArray.Parse(response.ToString()))
                                Catch ex As Exception
                                    RaiseEvent MessageReceived(eventName, JArray.Parse($"[""{ex.ToString}""]"))
                                End Try
                            End Sub)

        AddHandler taskWebsocket.OnConnected, Sub(s, e)
                                                  Diagnostics.Trace.WriteLine($"Websocket connected to {strServerUrl}")
                                                  ' Set only here. Reconnect errors and reconnect
                                                  ' failures clear it, while plain errors leave it
                                                  ' unchanged.
                                                  Connected = True
                                              End Sub
        AddHandler taskWebsocket.OnDisconnected, Sub(s, e)
                                                     Diagnostics.Trace.WriteLine($"Websocket disconnectd {e}")
                                                     Connected = False
                                                 End Sub

        AddHandler taskWebsocket.OnError, Sub(s, e)
                                              Diagnostics.Trace.WriteLine($"Websocket error {e}")
                                          End Sub

        AddHandler taskWebsocket.OnReconnectError, Sub(s, e)
                                                       Diagnostics.Trace.WriteLine($"Websocket reconnected error {e}")
                                                       Connected = False
                                                   End Sub

        AddHandler taskWebsocket.OnReconnectFailed, Sub(s, e)
                                                        Diagnostics.Trace.WriteLine($"Websocket reconnected failed {e}")
                                                        Connected = False
                                                    End Sub

        Try
            ' Connecting is not awaited, so the constructor returns before the connection exists
            ' and Connected is still False.
            System.Threading.Tasks.Task.Run(Function() taskWebsocket.ConnectAsync())
        Catch ae As AggregateException
            If ae.InnerExceptions.Count = 0 AndAlso TypeOf ae.InnerExceptions(0) Is System.Net.WebSockets.WebSocketException Then
                mdLogger.SilentlyIgnoreException(ae)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Wait blocks until the emit has been sent, not until the server answers. The acknowledgement
    ''' arrives later as a MessageReceived event named "ACK-" plus the event name.
    ''' </summary>
    Public Sub Send(ByVal eventName As String, ByVal ParamArray data() As Object)
        If data Is Nothing Then
            taskWebsocket.EmitAsync(eventName, Sub(response)
                                                   RaiseEvent MessageReceived("ACK-" & eventName, JArray.Parse(response.ToString()))
                                               End Sub).Wait()
        Else
            taskWebsocket.EmitAsync(eventName, Sub(response)
                                                   RaiseEvent MessageReceived("ACK-" & eventName, JArray.Parse(response.ToString()))
                                               End Sub, data).Wait()
        End If

    End Sub

    ''' <summary>
    ''' Blocking request/response. Wait only covers sending, so the loop polls every 10 ms until the
    ''' acknowledgement callback sets resultJson. A parse failure still sets it, to an array holding
    ''' the exception text. The server must acknowledge the event for this call to return.
    ''' </summary>
    Public Function Query(ByVal eventName As String, ParamArray data() As Object) As JArray
        Dim resultJson As JArray = Nothing
        If data Is Nothing Then
            taskWebsocket.EmitAsync(eventName, Sub(response)
                                                   Try
                                                       resultJson = JArray.Parse(response.ToString())
                                                   Catch ex As Exception
                                                       resultJson = JArray.Parse($"[""{ex.ToString}""]")
                                                   End Try
                                               End Sub).Wait()
        Else
            taskWebsocket.EmitAsync(eventName, Sub(response)
                                                   Try
                                                       resultJson = JArray.Parse(response.ToString())
                                                   Catch ex As Exception
                                                       resultJson = JArray.Parse($"[""{ex.ToString}""]")
                                                   End Try
                                               End Sub, data).Wait()
        End If
        Do While resultJson Is Nothing
            Thread.Sleep(10)
        Loop

        Return resultJson
    End Function

    Public Sub Close()
        taskWebsocket.Dispose()
    End Sub

    Public Event MessageReceived(eventName As String, data As JArray)
    ''' <summary>
    ''' Reflects only what the connection event handlers last reported.
    ''' </summary>
    Public Connected As Boolean = False
End Class
