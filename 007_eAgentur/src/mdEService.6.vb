' Sends OpenData notifications, zip archives and compliance requests to partners, and manages API
' users on the middleware service through ExecuteMwApiMethod. Each partner call first looks up the
' partner's "OpenData" web setting, whose AuthMethod chooses between clOpenDataAPI, a script
' instance and a direct HTTP post. Partner answers are JSON with a "data" object: the Evaluate
' functions turn its missingfields, missingfiles and unsynchedData sections into dictionaries
' keyed by clRowIdentifier, and the GetHumanReadable functions format those into the text of a
' clOpenDataException. Several API-user functions check GetMwVersion before calling, and most of
' them trace, show and return the error message instead of throwing. Option Compare Text makes the
' = and Select Case string comparisons here case-insensitive, so "script" matches "Script".
Option Compare Text

Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports mimevel.crypto
Imports eAgentur.Net.Tools
Imports mimevel.interfaces
Imports mimevel.TinyS3Client
Imports System.Security.Cryptography
Imports mimevel.einvoice
Imports System.Net.Mime.MediaTypeNames
Imports mimevel.apiclient
Imports mimevel.common.Exceptions

Partial Public Module mdEService

    ''' <summary>
    ''' Tells a partner which rows changed. With the OpenAPI auth method it hands the identifiers to
    ''' clOpenDataAPI.NotifyComplianceData and returns an empty string. Otherwise it posts the
    ''' serialized identifiers to a callback route on the middleware. Unless told not to, it then
    ''' turns any missing fields, files or unsynched data in the answer into a clOpenDataException.
    ''' </summary>
    Public Function NotifyOpenDataPartner(colIdentifiers As List(Of clRowIdentifier), strPartnerId As String,
                                    Optional bThrowExceptionsOnMissingData As Boolean = True,
                                    Optional bShowErrorMessage As Boolean = False) As String
        Dim strAnswer As String = ""

        Dim wsetting = clSettings.clWebSettings.GetWebSetting("OpenData", strPartnerId)
        ' EqualsCI compares case-insensitively. When no web setting is found, the condition is
        ' false and the call takes the middleware route.
        If wsetting IsNot Nothing AndAlso "OpenDataOpenAPI".EqualsCI(MakeText(wsetting.GetSetting("AuthMethod"))) Then
            Dim oOpenDataAPI = New clOpenDataAPI(SessionInfo.DataBlock, wsetting)
            oOpenDataAPI.NotifyComplianceData(colIdentifiers)

        Else
            Dim objKeys As New JArray
            ' Each identifier goes into "keys" as its serialized text.
            colIdentifiers.ForEach(Sub(x) objKeys.Add(x.Serialize))

            Dim jobject As New JObject(New JProperty("keys", objKeys))

            ' Create the request body.
            Dim byteResult As Byte() = System.Text.Encoding.UTF8.GetBytes(jobject.ToString)
            Dim endType As String = ""
            ' The first identifier's TableID picks the route segment for the whole batch, so
            ' callers must pass at least one identifier and should group identifiers by table. For
            ' example, TableID "20" with partner P posts to callback/opendata/notify/contract/P.
            Select Case colIdentifiers(0).TableID
                Case "10"
                    endType = "customer"
                Case "20"
                    endType = "contract"
                Case "50"
                    endType = "affiliate"
                Case "14"
                    endType = "compliance"
            End Select

            Try
                ' The body is {"keys":[...]} with one serialized identifier per entry. The raw
                ' answer text is kept for the checks below and for the return value.
                strAnswer = MakeText(ExecuteMwApiMethod("callback/opendata/notify/" & endType & "/" & strPartnerId,
                                            System.Text.Encoding.UTF8.GetBytes(jobject.ToString), "application/json"))
            Catch ex As Exception
                ' The error is traced and, if requested, shown. It is then rethrown unchanged, so
                ' the caller still sees the failure.
                mdTracer.Trace("OpenData-NotifyOpendatapartner", "Error:", ex.Message)
                If bShowErrorMessage Then
                    ShowError(_TF("OpenData-Fehler: {0}", ex.Message))
                End If
                Throw
            End Try
            ' Compliance answers are not checked. Each Evaluate call parses the answer again and
            ' expects data.missingfields, data.missingfiles and data.unsynchedData all to be JSON
            ' objects.
            If bThrowExceptionsOnMissingData AndAlso (endType <> "compliance") Then
                If (EvaluateOpenDataAnswerForMissingFields(strAnswer).Count > 0) OrElse (EvaluateOpenDataAnswerForMissingFiles(strAnswer).Count > 0) OrElse (EvaluateOpenDataAnswerForUnsynchedData(strAnswer).Count > 0) Then
                    ' The three formatted parts are joined with line breaks. An empty part still
                    ' contributes its line break, so the message can contain blank lines.
                    Throw New clOpenDataException(GetHumanReadableMissingFieldMessage(EvaluateOpenDataAnswerForMissingFields(strAnswer)) & vbNewLine &
                                              GetHumanReadableMissingFileMessage(EvaluateOpenDataAnswerForMissingFiles(strAnswer)) & vbNewLine &
                                              GetHumanReadableUnsynchedDataMessage(EvaluateOpenDataAnswerForUnsynchedData(strAnswer)))
                End If
            End If
        End If
        Return strAnswer
    End Function

    ''' <summary>
    ''' Normalizes the path, then checks the ".zip" extension before checking that the file exists.
    ''' A nonexistent path without that extension therefore reports the extension error. The bytes
    ''' and the data file extracted by clInvestmentData.ExtractDataFileFromZip are passed on, with
    ''' no relation.
    ''' </summary>
    Public Function SubmitOpendataZip(oDataBlock As clDataBlock, strPartnerId As String, strZipFilePath As String) As String
        strZipFilePath = FixPath(strZipFilePath)
        If Not strZipFilePath.EndsWithCI(".zip") Then
            Throw New MimevelException(_TF("Der übergebene Dateipfad {0} führt zu keiner Zip Datei.", strZipFilePath))
        End If
        Dim strAnswer As String
        If File.Exists(strZipFilePath) Then
            strAnswer = SubmitOpendataZip(oDataBlock, strPartnerId, File.ReadAllBytes(FixPath(strZipFilePath)), Nothing, clInvestmentData.ExtractDataFileFromZip(strZipFilePath))
        Else
            Throw New MimevelException(_TF("Die Datei {0} existiert nicht und kann nicht versendet werden.", strZipFilePath))
        End If
        Return strAnswer
    End Function
    ''' <summary>
    ''' Passes Nothing for both the relation and the data text. Only the OpenAPI route makes use of
    ''' those two values.
    ''' </summary>
    <Obsolete("Use SubmitOpendataZip with Relation and data instead")>
    Public Function SubmitOpendataZip(oDataBlock As clDataBlock, strPartnerId As String, arrBytes() As Byte) As String
        Return SubmitOpendataZip(oDataBlock, strPartnerId, arrBytes, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Sends a zip archive to a partner by one of three routes. It returns "ok" from the OpenAPI
    ''' and direct routes, and the script's own answer from the Script route. Failures on each route
    ''' are raised as clOpenDataException.
    ''' </summary>
    Public Function SubmitOpendataZip(oDataBlock As clDataBlock, strPartnerId As String, arrBytes() As Byte,
                                      oRelation As clInterfaceRelation, strData As String) As String
        Dim strAnswer As String

        Dim strHost, strUser, strPassword As String
        Dim strMeldung, strRequestSignature, strQuelle As String
        Dim objWebRequest As HttpWebRequest

        Dim wsetting = clSettings.clWebSettings.GetWebSetting("OpenData", strPartnerId)
        strHost = MakeText(wsetting.GetSetting("webServerAddress"))
        strUser = MakeText(wsetting.GetSetting("user"))
        strPassword = MakeText(wsetting.GetSetting("password"))
        ' The branch order matters. The OpenAPI auth method wins first. Next, partners without an
        ' mimevel webserver must use the "Script" auth method. Only the remaining partners are
        ' posted directly to their eAgenturMW host.
        If "OpenDataOpenAPI".EqualsCI(MakeText(wsetting.GetSetting("AuthMethod"))) Then
            Dim oOpenDataAPI = New clOpenDataAPI(oDataBlock, wsetting)
            Try
                oOpenDataAPI.SubmitOpenDataZip(arrBytes, oRelation, strData, Nothing)
            Catch ex As APIClientException
                ' The API error's message, status code and response body are joined into one text,
                ' and the original exception is kept as the inner exception.
                Throw New clOpenDataException(ex.Message & vbNewLine & "Status: " & ex.StatusCode & vbNewLine & ex.Response, ex)
            End Try
            strAnswer = "ok"

        ElseIf Not MakeBool(wsetting.GetSetting("mimevelOpenDataPartner")) Then
            ' Partners flagged as not using the middleware webserver must have an AuthMethod. Only
            ' "Script" is accepted, compared case-insensitively because of Option Compare Text.
            If IsNotEmpty(MakeText(wsetting.GetSetting("AuthMethod"))) Then
                If MakeText(wsetting.GetSetting("AuthMethod")) = "Script" Then
                    Try
                        ' The script is loaded from a fixed path and cast to BaseOpenData. Any
                        ' failure, including a failed cast, is wrapped with a generic message and
                        ' keeps the cause as the inner exception.
                        strAnswer = CType(ScriptManager.GetScriptInstance(oDataBlock,
                        "62/Codebase_API_OpenData"), BaseOpenData).ExportData(wsetting, arrBytes)
                    Catch ex As Exception
                        Throw New clOpenDataException("Beim Senden eines Opendata ZipArchivs über ein Script ist ein Fehler aufgetreten.", ex)
                    End Try

                Else
                    Throw New clOpenDataException(_TF("Die Authmethode {0} wird bei Opendata nicht unterstützt.", MakeText(wsetting.GetSetting("AuthMethod"))))
                End If
            Else
                Throw New clOpenDataException("Das Senden eines Opendata Zip-Archivs zu einem Partner, der keinen Mimevel-Webserver nutzt, ist ohne Authmethod-Einstellung nicht möglich.")
            End If
        Else
            ' Host, user and partner id are required. An empty password passes this check and is
            ' sent as an empty value.
            If IsEmpty(strHost) OrElse IsEmpty(strUser) OrElse IsEmpty(strPartnerId) Then
                Throw New clOpenDataException(_TF("Die Zugangsdaten zum Zielsystem vom OpendataPartner {0} sind nicht vollständig hinterlegt", strPartnerId))
            End If

            strMeldung = "action/opendata/import"
            ' TrimStart prevents a doubled slash between the fixed prefix and the action. For
            ' example, host H gives H/eAgenturMW/action/opendata/import.
            strQuelle = strHost & "/eAgenturMW/" & strMeldung.TrimStart("/"c)

            ' All credentials travel in one custom Authorization header. The owner falls back to
            ' the partner id when OpenData-Owner is empty. Only the password is URL-encoded.
            strRequestSignature = "Logintype:apiuser " &
                "Custom User:" & strUser & " " &
                "Owner:" & Coalesce(MakeText(wsetting.GetSetting("OpenData-Owner")), strPartnerId) & " " &
                "Password:" & UrlEncode(strPassword)

            objWebRequest = CreateHttpWebRequest(strQuelle)

            objWebRequest.Headers.Add("Authorization", strRequestSignature)

            ' With no bytes, no body is written and the request keeps whatever method
            ' CreateHttpWebRequest set. Writing to GetRequestStream must happen before
            ' GetResponse.
            If arrBytes IsNot Nothing Then
                objWebRequest.Method = "POST"
                objWebRequest.ContentType = "application/zip"
                objWebRequest.GetRequestStream().Write(arrBytes, 0, arrBytes.Length)
            End If

            Try
                ' Any successful response means "ok", and its body is not read. Error statuses
                ' arrive as WebException, whose text clInetTransfer.ReadErrorMessage extracts.
                Using objResponse As HttpWebResponse = CType(objWebRequest.GetResponse(), HttpWebResponse)
                    strAnswer = "ok"

                End Using
            Catch ex As WebException
                Throw New clOpenDataException(clInetTransfer.ReadErrorMessage(ex), ex)
            End Try
        End If
        Return strAnswer
    End Function

    ''' <summary>
    ''' Reads data.missingfields, an object whose property names are serialized row identifiers and
    ''' whose values are arrays of field names. For example,
    ''' {"data":{"missingfields":{"&lt;id&gt;":["a","b"]}}} yields one entry whose list holds a and
    ''' b.
    ''' </summary>
    Public Function EvaluateOpenDataAnswerForMissingFields(strJson As String) As Dictionary(Of clRowIdentifier, List(Of String))
        Dim colMissingData As New Dictionary(Of clRowIdentifier, List(Of String))
        Dim jsondata As JObject = CType(((JObject.Parse(strJson)).GetValue("data")), JObject)
        Dim missingfields = CType(jsondata.GetValue("missingfields"), JObject)
        Dim jprop As JProperty
        For Each jprop In missingfields.Properties
            Dim rowidentifier = clRowIdentifier.DeSerialize(jprop.Name)
            ' jprop.First is the property's value token. It must be a JSON array, or the cast
            ' fails.
            Dim jresult As JArray = CType(jprop.First, JArray)
            Dim lstFields As New List(Of String)
            Dim jv As JValue
            For Each jv In jresult
                lstFields.Add(MakeText(jv.Value))
            Next jv
            colMissingData.Add(rowidentifier, lstFields)
        Next jprop


        Return colMissingData
    End Function

    ''' <summary>
    ''' Uses the same shape as the missing fields, but each value is a single scalar. The scalar is
    ''' converted by the explicit JToken-to-String cast.
    ''' </summary>
    Public Function EvaluateOpenDataAnswerForMissingFiles(strJson As String) As Dictionary(Of clRowIdentifier, String)
        Dim colMissingData As New Dictionary(Of clRowIdentifier, String)

        Dim jsondata As JObject = CType(((JObject.Parse(strJson)).GetValue("data")), JObject)
        Dim missingfiles = CType(jsondata.GetValue("missingfiles"), JObject)
        Dim jprop As JProperty
        For Each jprop In missingfiles.Properties
            Dim rowidentifier = clRowIdentifier.DeSerialize(jprop.Name)
            Dim jresult As String = CType(jprop.First, String)
            colMissingData.Add(rowidentifier, jresult)
        Next jprop

        Return colMissingData
    End Function

    ''' <summary>
    ''' Reads data.unsynchedData in the same way as the missing files. The formatter below prints
    ''' each key's FullID and does not print these string values.
    ''' </summary>
    Public Function EvaluateOpenDataAnswerForUnsynchedData(strJson As String) As Dictionary(Of clRowIdentifier, String)
        Dim colMissingData As New Dictionary(Of clRowIdentifier, String)

        Dim jsondata As JObject = CType(((JObject.Parse(strJson)).GetValue("data")), JObject)
        Dim missingfiles = CType(jsondata.GetValue("unsynchedData"), JObject)
        Dim jprop As JProperty
        For Each jprop In missingfiles.Properties
            Dim rowidentifier = clRowIdentifier.DeSerialize(jprop.Name)
            Dim jresult As String = CType(jprop.First, String)
            colMissingData.Add(rowidentifier, jresult)
        Next jprop

        Return colMissingData
    End Function

    ''' <summary>
    ''' Builds one line per row: the table's friendly name, the key, a singular or plural label,
    ''' then the FieldMap friendly name of each field. The trailing ", " is cut off, so fields A and
    ''' B give "&lt;table&gt; ID: 7, fehlende Felder: A, B". With an empty field list, the cut
    ''' removes the ": " instead.
    ''' </summary>
    Public Function GetHumanReadableMissingFieldMessage(colPartialData As Dictionary(Of clRowIdentifier, List(Of String))) As String
        Dim strMessage As String = ""
        For Each dictKVP In colPartialData
            strMessage &= dictKVP.Key.Table.FriendlyName & " ID: " & dictKVP.Key.Key & ", " & If(dictKVP.Value.Count > 1, "fehlende Felder", "fehlendes Feld") & ": "
            For Each field In dictKVP.Value
                strMessage &= FieldMap(field).FriendlyName & ", "
            Next field
            strMessage = strMessage.Substring(0, strMessage.Length - 2) & vbNewLine
        Next dictKVP

        Return strMessage
    End Function

    ''' <summary>
    ''' Builds one line per row, ending with the file value reported by the partner. An empty
    ''' dictionary gives an empty string.
    ''' </summary>
    Public Function GetHumanReadableMissingFileMessage(colPartialData As Dictionary(Of clRowIdentifier, String)) As String
        Dim strMessage As String = ""
        For Each dictKVP In colPartialData
            strMessage &= dictKVP.Key.Table.FriendlyName & " ID: " & dictKVP.Key.Key & ", fehlende Datei auf dem Webserver: " & dictKVP.Value
            strMessage &= vbNewLine
        Next dictKVP

        Return strMessage
    End Function

    ''' <summary>
    ''' Builds one line per row, ending with the row identifier's FullID. An empty dictionary gives
    ''' an empty string.
    ''' </summary>
    Public Function GetHumanReadableUnsynchedDataMessage(colPartialData As Dictionary(Of clRowIdentifier, String)) As String
        Dim strMessage As String = ""
        For Each dictKVP In colPartialData
            strMessage &= dictKVP.Key.Table.FriendlyName & " ID: " & dictKVP.Key.Key & ", fehlender unsynchronisierter Datensatz: " & dictKVP.Key.FullID
            strMessage &= vbNewLine
        Next dictKVP

        Return strMessage
    End Function

    Public Function RequestComplianceFromOpenDataPartner(oIdentifier As clRowIdentifier, strPartnerId As String,
                                    Optional bShowErrorMessage As Boolean = False) As String
        ' Wraps the single identifier in a one-element list and forwards to the list overload.
        Return RequestComplianceFromOpenDataPartner(New List(Of clRowIdentifier) From {oIdentifier}, strPartnerId, bShowErrorMessage)
    End Function

    ''' <summary>
    ''' Sorts identifiers into customers and contracts by comparing TableID with xtbl.KU and
    ''' xtbl.VT. Identifiers of any other table are left out of the request.
    ''' </summary>
    Public Function RequestComplianceFromOpenDataPartner(colIdentifiers As List(Of clRowIdentifier), strPartnerId As String,
                                    Optional bShowErrorMessage As Boolean = False) As String

        Dim strAnswer As String = ""
        Dim customerKeys As New JArray
        Dim contractKeys As New JArray
        Dim wsetting = clSettings.clWebSettings.GetWebSetting("OpenData", strPartnerId)
        colIdentifiers.ForEach(
            Sub(x)
                Select Case x.TableID
                    Case xtbl.KU.TableID
                        customerKeys.Add(x.Serialize)
                    Case xtbl.VT.TableID
                        contractKeys.Add(x.Serialize)
                End Select
            End Sub)

        ' The body is {"customers":[...],"contracts":[...],"type":"compliance","owner":partner}.
        ' Both arrays are always present, even when empty.
        Dim jobject As New JObject(New JProperty("customers", customerKeys))
        jobject.Add(New JProperty("contracts", contractKeys))
        jobject.Add(New JProperty("type", "compliance"))
        jobject.Add(New JProperty("owner", strPartnerId))

        ' Create the request body.
        Dim byteResult As Byte() = System.Text.Encoding.UTF8.GetBytes(jobject.ToString)
        Try
            strAnswer = MakeText(ExecuteMwApiMethod("action/opendata/request/compliance",
                            System.Text.Encoding.UTF8.GetBytes(jobject.ToString), "application/json"))
        Catch ex As Exception
            ' The error is traced and, if requested, shown, then rethrown. On success, the raw
            ' answer text is returned.
            mdTracer.Trace("OpenData-RequestCompliance", "Error:", ex.Message)
            If bShowErrorMessage Then
                ShowError(_TF("OpenData: {0}", ex.Message))
            End If
            Throw
        End Try

        Return strAnswer
    End Function

    ''' <summary>
    ''' Rejects user names containing '#', then posts the login, password, allowed APIs, e-mail and
    ''' names as JSON. On failure, the error is traced and shown, and the exception message is
    ''' returned in place of the service answer.
    ''' </summary>
    Public Function CreateApiUser(strUserNameWithoutDistribution As String, strPassword As String,
                                    Optional strAllowedApis As String = "", Optional strEMail As String = "",
                                    Optional strSurname As String = "", Optional strForename As String = "") As String
        Dim strAnswer As String
        ' Each character in this string is checked in turn. The first one found in the name is
        ' reported, so extending the string adds more forbidden characters.
        Dim illegalchars = "#".ToCharArray
        For Each ch In illegalchars
            If strUserNameWithoutDistribution.Contains(ch) Then
                Throw New MimevelException("Unerlaubtes Zeichen im Benutzernamen. Nicht erlaubte Zeichen: " & ch)
            End If
        Next

        Dim jobject As New JObject(New JProperty("login", strUserNameWithoutDistribution))
        jobject.Add(New JProperty("pwd", strPassword))
        jobject.Add(New JProperty("allowedApis", strAllowedApis))
        jobject.Add(New JProperty("email", strEMail))
        jobject.Add(New JProperty("surname", strSurname))
        jobject.Add(New JProperty("forename", strForename))
        Try
            strAnswer = MakeText(ExecuteMwApiMethod("action/apiuser/new",
                           Encoding.UTF8.GetBytes(jobject.ToString), "application/json"))
        Catch ex As Exception
            mdTracer.Trace("ApiUser-CreateApiUser", "Error:", ex.Message)
            ShowError(_TF("ApiUser: {0}", ex.Message))
            strAnswer = ex.Message
        End Try
        Return strAnswer
    End Function

    Public Function AllowApiUserForOpenData(strUserNameWithoutDistribution As String, strPartner As String,
                                            bForHaftungsdach As Boolean) As String
        Dim strAnswer As String

        ' The outer JObject constructor copies the inner object, giving the body
        ' {"partner":...,"forHaftungsdach":...}.
        Dim jobject As New JObject(New JObject(New JProperty("partner", strPartner)))
        jobject.Add(New JProperty("forHaftungsdach", bForHaftungsdach))
        Try
            ' The user name is placed directly into the route path. Errors come back as the
            ' returned text rather than as an exception.
            strAnswer = MakeText(ExecuteMwApiMethod("action/apiuser/" & strUserNameWithoutDistribution &
                           "/allow_for_opendata/",
                           System.Text.Encoding.UTF8.GetBytes(jobject.ToString), "application/json"))
        Catch ex As Exception
            mdTracer.Trace("ApiUser-AllowApiUserForOpenData", "Error:", ex.Message)
            ShowError(_TF("ApiUser: {0}", ex.Message))
            strAnswer = ex.Message
        End Try

        Return strAnswer
    End Function

    Public Function ApiUserAddAllowedUrl(strUserNameWithoutDistribution As String, strUrl As String) As String
        Return ApiUserAddAllowedUrls(strUserNameWithoutDistribution, {strUrl})
    End Function

    ''' <summary>
    ''' Fügt eine Liste von Urls der vorhandenen Liste hinzu
    ''' </summary>
    ''' <param name="strUserNameWithoutDistribution"></param>
    ''' <param name="arrUrls"></param>
    ''' <returns></returns>
    Public Function ApiUserAddAllowedUrls(strUserNameWithoutDistribution As String, arrUrls As String()) As String
        ' The middleware version must be strictly greater than 1.0.6401, so an equal version
        ' throws. The version check runs before any request: an old service raises
        ' MimevelException, while service errors are returned as text.
        Dim strAnswer As String
        Dim strVersion As String
        strVersion = "1.0.6401"
        If GetMwVersion() > New Version(strVersion) Then
            ' Through the copy constructor, the body becomes {"urls":[...]}, with one array entry
            ' per URL.
            Dim jobject As New JObject(New JObject(New JProperty("urls", arrUrls)))
            Try
                strAnswer = MakeText(ExecuteMwApiMethod("action/apiuser/" & strUserNameWithoutDistribution &
                    "/add_allowed_urls/",
                    System.Text.Encoding.UTF8.GetBytes(jobject.ToString), "application/json"))
            Catch ex As Exception
                mdTracer.Trace("ApiUser-AddAllowedUrls", "Error:", ex.Message)
                ShowError(_TF("ApiUser: {0}", ex.Message))
                strAnswer = ex.Message
            End Try
        Else
            Throw New MimevelException(_TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", New Version(strVersion)))
        End If

        Return strAnswer
    End Function

    ''' <summary>
    ''' Setzt eine neue Liste von Urls
    ''' </summary>
    ''' <param name="strUserNameWithoutDistribution"></param>
    ''' <param name="arrUrls"></param>
    ''' <returns></returns>
    Public Function ApiUserSetAllowedUrls(strUserNameWithoutDistribution As String, arrUrls As String()) As String
        Dim strAnswer As String
        Dim strVersion As String
        strVersion = "1.0.6401"
        ' Uses the same version gate, body shape and error handling as ApiUserAddAllowedUrls. Only
        ' the route differs.
        If GetMwVersion() > New Version(strVersion) Then
            Dim jobject As New JObject(New JObject(New JProperty("urls", arrUrls)))
            Try
                strAnswer = MakeText(ExecuteMwApiMethod("action/apiuser/" & strUserNameWithoutDistribution &
                    "/set_allowed_urls/",
                    System.Text.Encoding.UTF8.GetBytes(jobject.ToString), "application/json"))
            Catch ex As Exception
                mdTracer.Trace("ApiUser-AddAllowedUrls", "Error:", ex.Message)
                ShowError(_TF("ApiUser: {0}", ex.Message))
                strAnswer = ex.Message
            End Try
        Else
            Throw New MimevelException(_TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", New Version(strVersion)))
        End If

        Return strAnswer
    End Function

    ''' <summary>
    ''' Needs a middleware version above 1.0.6401. The call sends no body and returns the raw answer
    ''' text, or the error message on failure.
    ''' </summary>
    Public Function ApiUserDetails(strUserNameWithoutDistribution As String) As String
        Dim strAnswer As String
        Dim strVersion As String
        strVersion = "1.0.6401"
        If GetMwVersion() > New Version(strVersion) Then
            Try
                strAnswer = MakeText(ExecuteMwApiMethod("action/apiuser/" & strUserNameWithoutDistribution &
                    "/details/", Nothing, Nothing))
            Catch ex As Exception
                mdTracer.Trace("ApiUser-AddAllowedUrls", "Error:", ex.Message)
                ShowError(_TF("ApiUser: {0}", ex.Message))
                strAnswer = ex.Message
            End Try
        Else
            Throw New MimevelException(_TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", New Version(strVersion)))
        End If

        Return strAnswer
    End Function

    ''' <summary>
    ''' Has no version gate. The user name and the product are both appended to the route path, and
    ''' errors are returned as text.
    ''' </summary>
    Public Function EnableProductForOpenDataUser(strUserNameWithoutDistribution As String, strProdukt As String) As String
        Dim strAnswer As String
        Try
            strAnswer = MakeText(ExecuteMwApiMethod("action/apiuser/" &
            strUserNameWithoutDistribution &
            "/add_product_to_opendata_user/" & strProdukt, Nothing, Nothing))
        Catch ex As Exception
            mdTracer.Trace("ApiUser-EnableProductForOpenDataUser", "Error:", ex.Message)
            ShowError(_TF("ApiUser: {0}", ex.Message))
            strAnswer = ex.Message
        End Try

        Return strAnswer
    End Function

    ''' <summary>
    ''' Needs a middleware version above 1.0.6011. Reads data.result.exists, and overwrites
    ''' strOpendataOwner from opendataowner only when exists is true. Otherwise, the ByRef argument
    ''' keeps the caller's value. Errors are traced, shown and rethrown.
    ''' </summary>
    Public Function OpendataUserExists(strUserNameWithoutDistribution As String, ByRef strOpendataOwner As String) As Boolean
        Dim bAnswer As Boolean
        Dim strVersion As String
        strVersion = "1.0.6011"
        If GetMwVersion() > New Version(strVersion) Then
            Dim bExists As Boolean = False
            Try
                Dim result = CType(CType(JObject.Parse(MakeText(ExecuteMwApiMethod("action/apiuser/" & strUserNameWithoutDistribution & "/exists", Nothing, Nothing))).GetValue("data"), JObject).GetValue("result"), JObject)
                bExists = MakeBool(DirectCast(result("exists"), JValue).Value)
                If bExists Then
                    strOpendataOwner = MakeText(DirectCast(result("opendataowner"), JValue).Value)
                End If
            Catch ex As Exception
                mdTracer.Trace("ApiUser-OpendataUserExists", "Error:", ex.Message)
                ShowError(_TF("ApiUser: {0}", ex.Message))
                Throw
            End Try
            bAnswer = bExists
        Else
            Throw New clOpenDataException(_TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", New Version(strVersion)))
        End If
        Return bAnswer
    End Function

    ''' <summary>
    ''' Needs a middleware version above 1.0.6055. Reads the top-level "ok" field, not data.result.
    ''' There is no catch here, so call and parse errors reach the caller directly.
    ''' </summary>
    Public Function DisableOpendataUser(strUserNameWithoutDistribution As String) As Boolean
        Dim bAnswer As Boolean
        Dim strVersion As String
        strVersion = "1.0.6055"
        If GetMwVersion() > New Version(strVersion) Then
            Dim result = Newtonsoft.Json.Linq.JObject.Parse(MakeText(ExecuteMwApiMethod("action/apiuser/" & strUserNameWithoutDistribution & "/disable_opendata_user", Nothing, Nothing)))
            bAnswer = MakeBool(result("ok"))
        Else
            Throw New clOpenDataException(_TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", New Version(strVersion)))
        End If
        Return bAnswer
    End Function

    ''' <summary>
    ''' Needs a middleware version above 1.0.6011. Returns the data.result object as JSON text.
    ''' Errors are traced, shown and rethrown.
    ''' </summary>
    Public Function OpendataInfo() As String
        Dim strVersion As String
        strVersion = "1.0.6011"
        If GetMwVersion() > New Version(strVersion) Then
            Try
                Dim result = CType(CType(Newtonsoft.Json.Linq.JObject.Parse(MakeText(ExecuteMwApiMethod("action/apiuser/opendatainfo", Nothing, Nothing))).GetValue("data"), JObject).GetValue("result"), JObject)
                Return result.ToString
            Catch ex As Exception
                mdTracer.Trace("mdEservice-OpendataInfo", "Error:", ex.Message)
                ShowError(_TF("ApiUser: {0}", ex.Message))
                Throw
            End Try
        Else
            Throw New clOpenDataException(_TF("Die Service-Api-Version (mw) ist leider zu alt. Es wird mindestens Version {0} benötigt", New Version(strVersion)))
        End If

    End Function

End Module
