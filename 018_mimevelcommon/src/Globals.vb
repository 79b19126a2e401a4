' Keeps process-wide service references taken once from an IServiceProvider, so other code can
' reach the web-request site, UI services, logging, localization and settings through shared
' fields. Init must run before any other member: GetService reads serviceProvider, and the
' translation and error helpers use Localizer and UIServices directly.
Imports mimevel.common.csharp
Imports mimevel.interfaces

Public Class Globals


    Private Shared serviceProvider As IServiceProvider

    Public Shared WebRequestCreatorSite As IWebRequestCreatorSite

    Public Shared UIServices As IMimevelUIServices

    Public Shared Logger As ILogger

    Public Shared Localizer As ILocalization

    Public Shared Settings As IMimevelSettingsServices

    ''' <summary>
    ''' wird durch Services.Initialize in Bootstrapper gerufen und setzt die Instanzvariablen der Klasse Globals
    ''' </summary>
    ''' <param name="oServiceProvider"></param>
    Public Shared Sub Init(oServiceProvider As IServiceProvider)

        serviceProvider = oServiceProvider

        ' Einmal die Services in die Komponenten injecten

        WebRequestCreatorSite = GetService(Of IWebRequestCreatorSite)()
        UIServices = GetService(Of IMimevelUIServices)()
        Logger = GetService(Of ILogger)()
        Localizer = GetService(Of ILocalization)()
        Settings = GetService(Of IMimevelSettingsServices)()

        ' The resolved web-request site must also implement IServiceProvider, or CType throws
        ' InvalidCastException here.
        Tools.InitSite(CType(WebRequestCreatorSite, IServiceProvider))

    End Sub

    Public Shared Function GetService(Of T)() As T
        ' If the provider has no service for T and returns Nothing, callers get Nothing, or the
        ' default value when T is a value type.
        Return CType(serviceProvider.GetService(GetType(T)), T)
    End Function

    Public Shared Function _TFKey(key As String, defaultText As String, ParamArray args() As String) As String
        Dim translated = Localizer.Translate(key, key)
        ' Formatting happens only when args are given, so "{0} files" with args "3" gives "3
        ' files", while text without args keeps its braces literally.
        Return If(translated Is Nothing OrElse args Is Nothing OrElse args.Length = 0, translated, String.Format(translated, args))
    End Function

    Public Shared Function _TF(key As String, ParamArray args() As String) As String
        Return _TFKey(key, key, args)
    End Function

    Public Shared Sub ShowError(ex As Exception, strReadableErrorMsg As String, bThrowExceptionInBatchMode As Boolean)
        UIServices.ShowError(ex, strReadableErrorMsg, bThrowExceptionInBatchMode)
    End Sub

End Class
