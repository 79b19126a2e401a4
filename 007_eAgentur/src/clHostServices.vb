' Connects the program's libraries to the program's own modules. GetService returns this object
' for any interface it implements, including IServiceProvider itself. It creates UI, localization
' and interface-log services on request. The web methods delegate to mdEService, and the string
' variants only wrap the byte variants in UTF-8. Log calls go to mdLogger. Settings come from
' Settings.DBProps through reflection, falling back to the stored database parameter.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports mimevel.interfaces

''' <summary>
''' What the program hands to its libraries (mimevel.common.Globals.Init, mimevel.apiclient.Services.InitSite):
''' web requests through the program's proxy settings, its log, its database settings, its UI and
''' translations, and the interface log for API calls.
''' </summary>
Friend Class clHostServices
    Implements IServiceProvider, IWebRequestCreatorSite, ILogger, IMimevelSettingsServices

    Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
        ' Checked first, so IWebRequestCreatorSite, ILogger, IMimevelSettingsServices and Object
        ' are all answered by this same instance.
        If serviceType.IsInstanceOfType(Me) Then Return Me
        ' UI services and the interface log are created anew for each request, while localization
        ' always hands back the shared Instance.
        If serviceType Is GetType(IMimevelUIServices) Then Return New MimevelUIServices
        If serviceType Is GetType(ILocalization) Then Return MimevelLocalizationServices.Instance
        If serviceType Is GetType(IAPIClientLogger) Then Return New clInterfaceLog
        ' An unknown service type gives Nothing, so callers must check the result rather than
        ' expect an exception.
        Return Nothing
    End Function

#Region "IWebRequestCreatorSite"
    Public Function CreateHttp(url As String) As HttpWebRequest Implements IWebRequestCreatorSite.CreateHttp
        Return mdEService.CreateHttpWebRequest(url)
    End Function

    Public Function CreateHttpClient(Optional timeoutsec As Integer = 60) As HttpClient Implements IWebRequestCreatorSite.CreateHttpClient
        Return mdEService.CreateHttpClient(timeoutsec)
    End Function

    Public Function FetchString(url As String, Optional method As String = "GET") As String Implements IWebRequestCreatorSite.FetchString
        ' The response is decoded as UTF-8 whatever charset the server declares.
        Return Encoding.UTF8.GetString(FetchBinary(url, method))
    End Function

    Public Function FetchBinary(url As String, Optional method As String = "GET") As Byte() Implements IWebRequestCreatorSite.FetchBinary
        Using oClient = mdEService.CreateWebClient()
            ' Any method other than "GET" is sent as an upload with an empty body, so the verb
            ' (for example "DELETE") still reaches the server.
            If method = "GET" Then Return oClient.DownloadData(url)
            Return oClient.UploadData(url, method, New Byte() {})
        End Using
    End Function

    Public Function PostString(url As String, data As String, Optional method As String = "POST") As String Implements IWebRequestCreatorSite.PostString
        Return Encoding.UTF8.GetString(PostBinary(url, Encoding.UTF8.GetBytes(data), method))
    End Function

    Public Function PostBinary(url As String, data() As Byte, Optional method As String = "POST") As Byte() Implements IWebRequestCreatorSite.PostBinary
        Using oClient = mdEService.CreateWebClient()
            Return oClient.UploadData(url, method, data)
        End Using
    End Function
#End Region

#Region "ILogger"
    Public Sub LogError(strSubSystem As String, message As String) Implements ILogger.LogError
        mdLogger.LogError(strSubSystem, message)
    End Sub

    ''' <summary>
    ''' This overload has no exception object, so it writes through LogError.
    ''' </summary>
    Public Sub LogException(strSubSystem As String, message As String) Implements ILogger.LogException
        mdLogger.LogError(strSubSystem, message)
    End Sub

    Public Sub LogException(strSubSystem As String, strDetails As String, ex As Exception) Implements ILogger.LogException
        mdLogger.LogException(strSubSystem, strDetails, ex)
    End Sub
#End Region

    ''' <summary>A database property by its name (its Value where it has one), else the stored parameter.</summary>
    Public Function GetMimevelSetting(strKey As String) As Object Implements IMimevelSettingsServices.GetMimevelSetting
        ' Until DBProps is loaded, every key returns Nothing, and the stored-parameter fallback is
        ' not reached either.
        If Settings.DBProps Is Nothing Then Return Nothing
        ' A key that names no public member of DBProps is read as a stored parameter instead.
        If Settings.DBProps.GetType().GetMember(strKey).Length = 0 Then Return Settings.LoadDBSetting(strKey)
        Dim oValue = CallByName(Settings.DBProps, strKey, CallType.Get)
        ' A member value with a Value property is unwrapped; any other value comes back as its
        ' text, so an Integer 5 would return "5".
        Dim oInner = oValue?.GetType().GetProperty("Value")
        Return If(oInner Is Nothing, oValue?.ToString(), oInner.GetValue(oValue))
    End Function
End Class
