' Talks to the middleware server over HTTP: it reads and caches the middleware version and
' settings, checks and applies patches, runs authenticated API calls, loads frontend translations
' and downloads update files. GetMwVersion fetches the version once per run and falls back to
' 0.0.0, and every version gate here compares against that value. ExecuteMwApiMethod builds the
' Authorization header, sends GET or POST, and turns JSON answers with ok=false or error fields
' into MimevelException. GetMwSetting keeps a per-name cache that notification broker callbacks
' clear. Option Compare Text makes the string comparisons in this module case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Text
Imports Veldevik.Syntax
Imports Eagentur.Meldewesen
Imports eAgentur.mdGlobals
Imports eAgentur.Tools
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Renci.SshNet
Imports SkiaSharp
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports mimevel
Imports mimevel.apiclient
Imports mimevel.Client.GDW
Imports mimevel.common.Api.Model.AmMitteilung
Imports mimevel.common.Api.Model.Product
Imports mimevel.crypto
Imports mimevel.soapclients

Partial Module mdEService

  ''' <summary>
  ''' DownloadUpdateFile appends the file name directly, so this prefix must end with a slash.
  ''' </summary>
  Public Const BaseAddress As String = "https://updates.example/update/"
  ''' <summary>
  ''' Set only by GetMwVersion and never reset in this module; 0.0.0 marks a version that could not
  ''' be read.
  ''' </summary>
  Private moMwVersion As Version
  Private moMimevelLiveVersion As Version
  ''' <summary>
  ''' Holds only values that were fetched successfully, keyed by setting name; the broker callbacks
  ''' registered in GetMwSetting empty it.
  ''' </summary>
  Private moMwSettingsValue As New Dictionary(Of String, String)
  ''' <summary>
  ''' Ob die Middleware Feldwerte ohne XML-Kodierung annimmt: das tut sie, wenn sie die Einstellung
  ''' use-xml-encoded-field-values kennt. Einmal je Programmlauf gefragt.
  ''' </summary>
  Friend ReadOnly MwSupportsNonXmlEncodedValues As New Lazy(Of Boolean)(Function() GetMwSetting("use-xml-encoded-field-values") IsNot Nothing)
#Region "MW Patch System"
  ''' <summary>
  ''' An unknown version (0.0.0) yields False instead of an exception, so callers without a
  ''' reachable middleware just see no patch.
  ''' </summary>
  Public Function MwIxbeRenPatchAvailable() As Boolean
    If GetMwVersion().Equals(New Version(0, 0, 0)) Then Return False
    If GetMwVersion() < New Version(6, 24, 8579) Then Throw New clLocalizedException("Die aktive Middleware Version unterstützt diese Funktion zum Ausführen der Patches nicht.")
    If GetMwVersion() < New Version(6, 23, 8471) Then Return True
    ' Only the part of SoftwareVersion before the first space is appended, e.g. "6.25.1 beta"
    ' becomes "6.25.1".
    Dim obj = JObject.Parse(clInetTransfer.DownloadPage($"{GetMWServerAddress("/eAgenturMW/service/patches/mimevel-pro-patch-available/")}{(SoftwareVersion).Split(" "c)(0)}", Nothing))
    Dim data = obj.Value(Of JObject)("data")
    ' On failure the server log is traced and the last_patch_message from data is shown to the
    ' user.
    If obj.Value(Of Boolean)("ok") = False Then
      TraceWarn($"mimevel-pro-patch-available log:{vbCrLf}{data.Value(Of String)("log")}")
      Throw New mimevel.common.Exceptions.MimevelException($"Fehler beim Abfragen des Patch-Status. Bitte den Support benachrichtigen:{vbCrLf}{data.Value(Of String)("last_patch_message")}")
    End If
    ' The answer carries its flag in data.result, converted with MakeBool.
    Return MakeBool(data("result"))
  End Function
  ''' <summary>
  ''' Needs at least 6.23.8447; unlike the availability check, an unknown version 0.0.0 also throws
  ''' here.
  ''' </summary>
  Public Sub ApplyMwPatches()
    If GetMwVersion() < New Version(6, 23, 8447) Then Throw New clLocalizedException("Die aktive Middleware Version unterstützt diese Funktion noch nicht.")
    Dim strJson = clInetTransfer.DownloadPage($"{GetMWServerAddress("/eAgenturMW/service/patches/apply-mimevel-pro-patches/")}{(SoftwareVersion).Split(" "c)(0)}", Nothing)
    ' The raw JSON is traced before parsing so that an answer that cannot be parsed still shows up
    ' in the trace.
    TraceInfo($"apply-mimevel-pro-patches result: {strJson}")
    Dim obj = JObject.Parse(strJson)
    If obj.Value(Of Boolean)("ok") = False Then
      Dim data = obj.Value(Of JObject)("data")
      TraceWarn($"apply-mimevel-pro-patches log:{vbCrLf}{data.Value(Of String)("log")}")
      Throw New mimevel.common.Exceptions.MimevelException($"Fehler beim Anwenden der Patches. Bitte den Support benachrichtigen:{vbCrLf}{data.Value(Of String)("last_patch_message")}")
    End If
  End Sub
  ''' <summary>
  ''' Returns Nothing without any call when a sync username is set; otherwise the owner name is
  ''' URL-encoded into the path.
  ''' </summary>
  Private Function CreateProductOnWebserver(ByVal strOwner As String) As DateTime?
    If IsNotEmpty(Settings.DBProps.SyncUsername.StringValue) Then
      Return Nothing
    End If
    Try
      Return ExecuteMwApiMethod($"action/create_new_product/{UrlEncode(strOwner, Encoding.UTF8)}")
    Catch ex As Exception
      ' Errors are shown to the user rather than rethrown, and the caller gets Nothing.
      ShowError(ex, _TF("Fehler beim Anlegen im Web" & vbNewLine &
             "Das Produkt {0} konnte nicht im Web angelegt werden." & vbNewLine &
             "Bitte kontaktieren Sie den mimevel Support.", strOwner), True)
      Return Nothing
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Gets the version of the MW
  ''' </summary>
  Friend Function GetMwVersion() As Version
    ' The first result, including the 0.0.0 fallback, is kept for the rest of the run, so a failed
    ' lookup is not retried.
    If moMwVersion IsNot Nothing Then Return moMwVersion
    Try
      Dim w = GetMWServerAddress()
      ' No request is made when the address is empty or equals this fixed address; the comparison
      ' ignores case because of Option Compare Text.
      If IsNotEmpty(w) AndAlso w <> "https://kundenkuerzel-webstack.example" Then
        Dim azAntw = JObject.Parse(clInetTransfer.DownloadPage($"{GetMWServerAddress()}/eAgenturMW/diagnostics/version", Nothing))
        ' Expects data.Version in the answer; a missing field or an unparsable string ends in the
        ' Catch below.
        moMwVersion = New Version(CStr(azAntw("data")("Version")))
      End If
    Catch ex As Exception
      mdLogger.SilentlyIgnoreException(ex)
    End Try
    ' 0.0.0 compares lower than any real version, so every later gate such as RequireMwVersion
    ' fails.
    If moMwVersion Is Nothing Then moMwVersion = New Version(0, 0, 0)
    Return moMwVersion
  End Function

  ''' <summary>
  ''' Gets the version of the mimevel live server
  ''' </summary>
  Friend Function GetMimevelLiveVersion() As Version
    ' Unlike GetMwVersion, the 0.0.0 fallback is returned but not stored, so a failed lookup is
    ' tried again on the next call.
    If moMimevelLiveVersion IsNot Nothing Then Return moMimevelLiveVersion
    Try
      If MimevelLiveClient IsNot Nothing Then moMimevelLiveVersion = MimevelLiveClient.GetMimevelLiveVersion(True)
    Catch ex As Exception
      mdLogger.SilentlyIgnoreException(ex)
    End Try
    Return If(moMimevelLiveVersion, New Version(0, 0, 0))
  End Function

  ''' <summary>
  ''' The Static flag makes sure the two broker callbacks are registered only on the first call.
  ''' </summary>
  Friend Function GetMwSetting(strSettingsName As String) As String
    Static bRegistered As Boolean
    If Not bRegistered Then
      ' Als Event für beide registrieren, da NotificationBroker alle Events und SubEvents durchgeht
      Const strOwner = "Settings"
      clNotificationBroker.Register(strOwner, Sub(strEvent, strSubEvent, arrArguments)
                                                moMwSettingsValue.Clear()
                                              End Sub)
      ' Bei einem Sync der Settings-Tabelle wird der Cache gelöscht, damit er neu geladen wird
      Const strOwnerSync = "Sync"
      clNotificationBroker.Register(strOwnerSync, Sub(strEvent, strSubEvent, arrArguments)
                                                    ' Only an AfterSync event with at least two
                                                    ' arguments, whose first is a SyncTask for table 93,
                                                    ' clears the cache.
                                                    If strSubEvent = "AfterSync" AndAlso arrArguments.Length >= 2 Then
                                                      If TypeOf (arrArguments(0)) Is clSyncSystem.SyncTask Then
                                                        Dim task As clSyncSystem.SyncTask = arrArguments(0)
                                                        If task.TableID = "93" Then ' 93=Settings
                                                          moMwSettingsValue.Clear()
                                                        End If
                                                      End If
                                                    End If
                                                  End Sub)
      bRegistered = True
    End If


    ' A cache hit skips the HTTP request; a miss fetches the setting and stores it.
    If moMwSettingsValue.ContainsKey(strSettingsName) Then
      Return moMwSettingsValue(strSettingsName)
    End If
    Try
      Dim strJson As String = clInetTransfer.DownloadPage(GetMWServerAddress() & "/eAgenturMW/diagnostics/settings/" & strSettingsName, Nothing)
      ' An empty answer returns Nothing without caching, so the next call asks the server again.
      If mdTools.IsEmpty(strJson) Then Return Nothing
      Dim strValue As String = CStr(JObject.Parse(strJson)("data")("value"))
      moMwSettingsValue.Add(strSettingsName, strValue)
      Return strValue
    Catch ex As Exception
      ' Any failure (network, parse, missing data.value) yields Nothing, which
      ' MwSupportsNonXmlEncodedValues reads as False.
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Prüft in der Middleware die Version und ob die API funktioniert damit
  ''' </summary>
  ''' <returns>True wenn die Version passt</returns>
  Friend Function RequireMwVersion(oVersion As Version) As Boolean
    ' The notice goes through ShowInfoOnce and the caller gets False instead of an exception.
    If GetMwVersion() < oVersion Then
      mdTools.ShowInfoOnce(Nothing, _TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", oVersion))
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' New Version throws on a malformed string; with the 0.0.0 fallback every positive version
  ''' returns False.
  ''' </summary>
  Public Function CheckMWVersion(ByVal strVersion As String) As Boolean
    If GetMwVersion() < New Version(strVersion) Then
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' (Expired) Ab dieser Version wird die EService-API benutzt, was die alte MW-API nicht mehr unterstützt
  ''' </summary>
  Private ReadOnly Property MwHasEServiceApi As Boolean
    Get
      Return CheckMWVersion("6.23.8348")
    End Get
  End Property

  ''' <summary>
  ''' Ab dieser Version wird die Syntaxprüfung unterstützt
  ''' </summary>
  Friend ReadOnly Property MwHasScriptCheckApi As Boolean
    Get
      Return CheckMWVersion("6.25.8740")
    End Get
  End Property

  ''' <summary>
  '''  Ab dieser Version wird MimevelSign als Vermittler benutzt
  ''' </summary>
  Friend ReadOnly Property MwHasMimevelSignProxy As Boolean
    Get
      Return CheckMWVersion("6.25.8750")
    End Get
  End Property

  ''' <summary>
  ''' Returns FrontendTranslations
  ''' </summary>
  Public Function GetFrontendTranslations(Optional ByVal strFrontendURL As String = Nothing) As List(Of Tuple(Of String, String))
    Dim retList As New List(Of Tuple(Of String, String))
    Dim sourceFnct As String = $"{NameOf(mdEService)} - {NameOf(GetFrontendTranslations)}"
    ' Without an explicit URL the customer portal address from the settings plus /api/translations
    ' is used.
    Dim URL As String = If(String.IsNullOrEmpty(strFrontendURL), Settings.DBProps.WebServerAddressKDPortal.StringValue & "/api/translations", strFrontendURL)
    Try
      Dim request = CreateHttpWebRequest(URL)
      Dim response As HttpWebResponse = request.GetResponse()
      If response.StatusCode = 200 Then
        Dim ret = clInetTransfer.ReadResponse(response)
        If IsNotEmpty(ret) Then
          Dim jObjFrontTranslations As JToken = TryParseJsonHash(Of JToken)(If(ret, "{}"), False)
          If jObjFrontTranslations("translations") IsNot Nothing Then
            ' The recursive "..key" path finds every key property at any depth; its Parent is the
            ' JProperty and that one's Parent the object holding key and description.
            Dim objs As IEnumerable(Of JToken) = jObjFrontTranslations("translations").SelectTokens("..key")
            For Each obj In objs
              If obj?.Parent IsNot Nothing Then
                Dim objParent = obj.Parent
                ' Only objects that have both key and description are used, e.g.
                ' {"key":"x","description":"y"} becomes ("cms|x","y").
                If objParent?.Parent?.SelectToken("description") IsNot Nothing Then
                  Dim strkey As JToken = objParent.Parent.SelectToken("key")
                  Dim strDescription As JToken = objParent.Parent.SelectToken("description")
                  Dim ToAdd = New Tuple(Of String, String)($"cms|{strkey.ToString}", strDescription.ToString)
                  ' Tuples compare by value, so a pair that appears twice is added once.
                  If Not retList.Contains(ToAdd) Then retList.Add(ToAdd)
                End If
              End If
            Next
          End If
        End If
      End If
    Catch xex As WebException
      ' A 404 counts as "no translations" and is logged only as info; other errors are logged as
      ' exceptions, and whatever was collected up to then is returned.
      If xex.Response IsNot Nothing AndAlso CType(xex.Response, HttpWebResponse).StatusCode = 404 Then
        mdLogger.LogInfo(sourceFnct, "FrontendURL does not exist", URL)
        Return retList
      End If
      mdLogger.LogException(sourceFnct, xex)
    Catch ex As Exception
      mdLogger.LogException(sourceFnct, ex)
    End Try
    Return retList
  End Function

  ''' <summary>
  ''' Sucht die API des angegebenen Pfads und gibt das Ergebnis als object zurück.<br/>
  ''' </summary>
  ''' <param name="oBody">Optional. Nothing für GET oder zu sendender Datenblock für POST</param>
  ''' <param name="strContentType">Content-Type für POST</param>
  Public Function ExecuteMwApiMethod(strPath As String, Optional oBody As Byte() = Nothing, Optional strContentType As String = Nothing) As Object
    Try
      ' The login user is the sync username when set, otherwise the UID; the owner is always the
      ' UID.
      Dim sUser As String = If(Not String.IsNullOrEmpty(Settings.DBProps.SyncUsername.Value),
                               Settings.DBProps.SyncUsername.Value, Settings.DBProps.UID.Value)
      ' Leading slashes are trimmed, so "/action/x" and "action/x" give the same URL.
      Dim strURL = $"{GetMWServerAddress()}/eAgenturMW/{strPath.TrimStart("/"c)}"
      Dim strAuthorization = $"Logintype:Poweruser Custom User:{sUser} Owner:{Settings.DBProps.UID.Value} Password:{UrlEncode(Settings.DBProps.PWD.Value)}"
      Dim request = CreateHttpWebRequest(strURL)
      request.Headers.Add("Authorization", strAuthorization)
      ' A body switches the request to POST; without a body the request keeps its default method.
      If oBody IsNot Nothing Then
        request.Method = "POST"
        If strContentType IsNot Nothing Then request.ContentType = strContentType
        request.GetRequestStream().Write(oBody, 0, oBody.Length)
      End If
      Dim Response As HttpWebResponse = request.GetResponse()
      ' PDF and RFC 822 answers are binary and come back as an Attachment instead of text.
      If Response.ContentType.EqualsCI("application/pdf") OrElse
         Response.ContentType.EqualsCI("message/rfc822") Then
        Dim oStream As New MemoryStream()
        Response.GetResponseStream().CopyTo(oStream)
        ' Rewinding is needed because CopyTo leaves the position at the end and the attachment
        ' would read nothing.
        oStream.Position = 0
        Return New Attachment(oStream, Response.ContentType)
      Else
        Dim strContent = clInetTransfer.ReadResponse(Response)
        TraceInfo(strContent)
        Dim azAntw = TryParseJsonHash(If(strContent, "{}"), False)
        ' An answer whose ok is not true throws with the whole response text as the message.
        If MakeBool(azAntw("ok")) = False Then Throw New mimevel.common.Exceptions.MimevelException(strContent)
        ' When data.changed_date is present the caller gets that date, otherwise the raw JSON
        ' string.
        If Not azAntw("data") Is Nothing AndAlso Not azAntw("data")("changed_date") Is Nothing Then
          Return MakeDate(azAntw("data")("changed_date"), Nothing)
        End If
        Return strContent
      End If
    Catch exWeb As WebException
      ' An HTTP error body is searched for error_message, then message, then data.error_message;
      ' without any of them the original WebException is rethrown.
      Dim strResponse = clInetTransfer.ReadResponse(exWeb.Response)
      Dim hash = TryParseJsonHash(If(IsNotEmpty(strResponse), strResponse, "{}"), False)
      If hash Is Nothing Then Throw
      If hash("error_message") IsNot Nothing Then
        Throw New mimevel.common.Exceptions.MimevelException(MakeText(hash("error_message")))
      ElseIf hash("message") IsNot Nothing Then
        Throw New mimevel.common.Exceptions.MimevelException(MakeText(hash("message")))
      ElseIf TypeOf hash("data") Is JObject AndAlso hash("data")("error_message") IsNot Nothing Then
        Throw New mimevel.common.Exceptions.MimevelException(MakeText(hash("data")("error_message")))
      Else
        Throw
      End If
    End Try
  End Function

  ''' <summary>
  ''' Optional parameters left out are sent as JSON null.
  ''' </summary>
  Public Sub SetWebOwnerInfos(ByVal strOwners As String(), Optional ByVal strTelNo As String = Nothing, Optional ByVal strEMail As String = Nothing, Optional ByVal strStreet As String = Nothing, Optional ByVal strZip As String = Nothing, Optional ByVal strCity As String = Nothing, Optional strSMS_From As String = Nothing)
    Try
      Dim data = New JObject(New JProperty("owners", strOwners),
                             New JProperty("phone", strTelNo),
                             New JProperty("email", strEMail),
                             New JProperty("street", strStreet),
                             New JProperty("zip", strZip),
                             New JProperty("city", strCity),
                             New JProperty("sms_from", strSMS_From))
      ' The body is UTF-8 JSON posted without an explicit content type; failures are shown to the
      ' user and not rethrown.
      ExecuteMwApiMethod("action/set_owner_infos", Encoding.UTF8.GetBytes(data.ToString()))
    Catch ex As Exception
      mdTools.ShowError(ex, _T("", Nothing), True)
    End Try
  End Sub

  ''' <summary>
  ''' Runs a single download sync for table 21 limited to the given product owner and returns the
  ''' text from DoWorkSync.
  ''' </summary>
  Public Function ImportProductFromWeb(ByVal oDataBlock As clDataBlock, ByVal strProductName As String) As String
    Dim OwnerList As clSyncSystem.clSyncOwner = New clSyncSystem.clSyncOwner(strProductName, mdFieldmap.enOwnerType.enOwnerProdukt, True)
    Dim oSimpleSyncTask = New clSyncSystem.SyncTaskSimple("21", OwnerList)
    ' Clearing the filter makes the sync load every row of a new product, not only changes.
    oSimpleSyncTask.Filter = Nothing ' immer alles laden, bei neuem Produkt
    Dim SyncTask = New clSyncSystem.SyncTask(oSimpleSyncTask, clSyncSystem.enSyncType.Download)
    Dim oSyncList As clSyncSystem.clSyncTaskList = New clSyncSystem.clSyncTaskList(SyncTask)
    Dim oSyncSystem As New clSyncSystem(oDataBlock, oSyncList, False)
    ' The default setting is used for both conflict-solving strategies.
    Return oSyncSystem.DoWorkSync(clSyncSystem.enConflictSolvingStrategy.enDefaultSetting, clSyncSystem.enConflictSolvingStrategy.enDefaultSetting)
  End Function

  ''' <summary>
  ''' Shortcut for the generic overload with T = JObject.
  ''' </summary>
  Private Function TryParseJsonHash(strJson As String, Optional bThrowOnError As Boolean = False) As JObject
    Return TryParseJsonHash(Of JObject)(strJson, bThrowOnError)
  End Function
  ''' <summary>
  ''' On a parse error it logs and returns Nothing, or throws a clLocalizedException that carries
  ''' the input when bThrowOnError is set.
  ''' </summary>
  Private Function TryParseJsonHash(Of T As JToken)(strJson As String, Optional bThrowOnError As Boolean = False) As T
    Try
      Return JToken.Parse(strJson)
    Catch ex As Exception
      If bThrowOnError Then Throw New clLocalizedException("{0}", ex.Message, strJson)
      mdLogger.LogException("TryParseJsonHash", ex)
      Return Nothing
    End Try
  End Function

  Public Sub DownloadUpdateFile(strFileName As String, strDestinationPath As String)
    Dim client = CreateWebClient()
    ' The file name is appended to BaseAddress unchanged, so it must already be a valid URL path
    ' segment.
    client.DownloadFile($"{mdEService.BaseAddress}{strFileName}", strDestinationPath)
  End Sub

End Module
