' Exchanges sync tables with a remote server over one of two protocols. One is a form-posted
' xmltransfer endpoint that carries the username and password in the query string. The other is a
' JSON task API authorised by an x-api-key header. Uploads return an empty string on success or a
' prefixed error message. Downloads return an XmlDocument whose z:row count must equal the rows
' attribute of xml/result, and throw otherwise. A JSON request either answers with state "success"
' at once or returns a task id. The id is then awaited through the module-wide socket listener (up
' to 5 s for taskComplete) and finally by polling the task URL. Option Compare Text makes every =
' and <> on strings here case-insensitive, so "FieldMap" matches "fieldmap" and "TaskComplete"
' matches "taskComplete".
Option Compare Text

Imports Newtonsoft.Json.Linq
Imports mimevel.common.Exceptions
Imports mimevel.sockets.socketIO
Imports eAgentur.Net.Tools
Imports eAgentur.Tools
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.Zip
Imports mimevel.common
Imports System.Collections
Imports eAgentur.Ecards
Imports System.Reflection
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Security.Claims
Imports Microsoft.IdentityModel.Tokens
Imports System.Net.Security
Imports System.Text
Imports System.Threading
Imports Veldevik.Syntax

Partial Public Module mdEService
    ''' <summary>
    ''' Relative application path that MakeResultUri joins onto the server address for the
    ''' xmltransfer download URL.
    ''' </summary>
    Private Const XMLTransferApplication As String = "xmltransfer"
    ''' <summary>
    ''' Application path for JSON downloads; JSON uploads build their URL through GetXmltransferUrl
    ''' instead.
    ''' </summary>
    Private Const MimevelLiveXMLTransferApplication As String = "backoffice/api/v1/task/xmltransfer"

    ''' <summary> The maximum number of ticket start requests that we send without taking a nap </summary>
    Private Const MaxTicketsPerRequest As Integer = 250


    ' new socket listener since we are too fast to register waiting
    Private goMimevelLiveSocketListener As clSocketIOClient

    ''' <summary>
    ''' Shared by every request. Interlocked.Increment in NextSyncCorrelationId keeps concurrent
    ''' callers from receiving the same suffix, and the first suffix handed out is 1.
    ''' </summary>
    Private mlSyncCorrelationId As Integer

    ''' <summary>Schickt eine DB-Tabelle als XML zum XML-Transfer-Service<br/>
    ''' We use this function to either send the fieldmap (strTableID="fieldmap") or a data table.
    ''' </summary>
    ''' <param name="strTableID">Table to send (or "fieldmap" to sync the fieldmap)</param>
    ''' <param name="strTableShort">Short table to send (or "fieldmap" to sync the fieldmap)</param>
    ''' <param name="oOutXml">Requeststream? Wenn angegeben, wird der Requeststream im oOutXml zurückgegeben. Blocking.<br/>
    ''' ist nicht angegeben (Nothing), so wird die Antwort des Servers ignoriert. Non-Blocking.</param>
    ''' <returns>Leerstring, wenn es geklappt hat, ansonsten eine Fehlermeldung</returns>
    Friend Function SubmitTableCore(ByVal DataBlock As clDataBlock, ByVal oMime As clMimeData, ByVal strTableID As String, ByVal strTableShort As String,
                                    ByVal strUser As String, ByVal strOwner As String,
                                    ByVal oBG As clSyncSystem, ByVal oOutXml As clInetTransfer.clRequestStream, ByVal dChangesSinceDate As Date) As String
        ' An empty result means success. Every path below leaves either "" or a message, because
        ' exceptions are caught rather than passed on.
        SubmitTableCore = ""
        ' Header mit Username/Password erzeugen
        Dim htReq As New clInetTransfer(oBG)

        ' Request zusammenbauen

        Dim strPWD As String = Settings.DBProps.PWD.Value
        ' Credentials travel in the query string, so each value is UrlEncoded; an unescaped "&" in
        ' the password would otherwise start a new parameter.
        Dim strURL As String = GetXmltransferUrl(Nothing) & _
                               "/upload.do?username=" & UrlEncode(strUser) & "&password=" & UrlEncode(strPWD) & "&NO_LOGOUT=1" &
                               "&TABLE_ID=" & UrlEncode(strTableShort) &
                               "&TABLE_OWNER=" & UrlEncode(strOwner) &
                               "&CORRELATION_ID=" & NextSyncCorrelationId()

        ' If we upload a fieldmap, send the id of the fieldmap table(s) to use for updating the substructures
        If strTableShort = "fieldmap" And clSyncSystem.UploadSingleProductFieldmap(False) Then
            ' The condition uses And rather than AndAlso, so UploadSingleProductFieldmap(False) is
            ' evaluated for every table, not only for fieldmaps.
            strURL &= "&updatingAllProductFMs=true"
            oMime.AddPart("updateAllProductFieldmaps", strOwner)
        End If

        ' The parameter is sent only to switch encoding off; when XmlEncodeDatabaseFields is True,
        ' nothing is appended.
        If Not XmlEncodeDatabaseFields Then
            strURL &= "&doubleXmlEncoding=0"
        End If

        ' A Date compared with Nothing is DateTime.MinValue, so a zero date adds no changes-since
        ' filter and the whole table is sent.
        If (dChangesSinceDate <> Nothing) Then
            strURL &= FormatInfoChangesSince(dChangesSinceDate)
        End If

        Try
            ' A caller that supplies oOutXml gets the blocking path; without it the form is posted
            ' and the response is not handed back.
            If Not oOutXml Is Nothing Then
                ' Übertragen und Antwort holen
                'Responseheader/Stream, Blocking
                Dim oStream As clInetTransfer.clRequestStream = htReq.GetStream(oMime, strURL, True)

                ' With the XMLTRANSFER debug flag, the response is copied to a temp log file. The
                ' consumed network stream is then replaced by a read handle on that file, so the
                ' caller still reads the same bytes.
                If Not oStream Is Nothing AndAlso Not oStream.oStream Is Nothing AndAlso IsDebugFlagTrue("XMLTRANSFER", False) Then
                    Dim strFileName = clSyncSystem.MakeXmlTransferTempLogFileName(strTableID, strOwner, "upload_response")
                    Using file = New IO.FileStream(strFileName, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                        CopyStream(oStream.oStream, file)
                    End Using
                    oStream.oStream = New IO.FileStream(strFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                End If
                ' The response stream is passed on to oOutXml only when htReq recorded no
                ' HTMLError.
                SubmitTableCore = htReq.HTMLError

                ' Abspeichern
                If String.IsNullOrEmpty(SubmitTableCore) Then
                    oOutXml.oStream = oStream.oStream
                    oOutXml.oResponse = oStream.oResponse
                End If
            Else
                'We have no response to process (no progress monitoring)
                'Therefore we do not need a listener
                'Keine Daten erwartet, muß aber sicherstellen, daß der RESPONSE-Stream empfangen und verarbeitet wird.
                'Denn HTMLError heißt, daß der SERVER Fehler protokolliert hat (kein XTI-Fehler)!
                htReq.PostForm2(oMime, strURL, False)
            End If
        Catch ex As Exception
            ' Transfer exceptions become the returned message and are logged; the function does
            ' not throw for them.
            SubmitTableCore = ex.Message
            LogException("mdEService.SubmitTableCore", ex)
        End Try

        ' Covers the non-blocking PostForm2 branch, whose HTMLError was not looked at inside the
        ' Try.
        If String.IsNullOrEmpty(SubmitTableCore) Then SubmitTableCore = htReq.HTMLError

        'Are we asked to resend product fieldmaps (on partial connection purge)
        If SubmitTableCore <> "" Then
            ' Example result: "Es ist ein Fehler ... Tabelle: fieldmap/user1 : <server text>".
            SubmitTableCore = "Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableShort & "/" & strUser & " : " & SubmitTableCore
            Dim bLoginError As Boolean = False

            'Fall ImportTable, wir kamen dann her, sehen aber meist Ex_Error-Zeilen/Spalten
            'Fall ExportTable/TableIDs->"Der Server antwortete"... und meldete irgendwas
            'in error Cases Additional info surely
            If SubmitTableCore.Contains("Ihre Anmeldung ist leider fehlgeschlagen, bitte überprüfen Sie Ihren Benutzernamen und Ihr Passwort.") Then bLoginError = True

            ' The login-failure text is recognised by its exact German server message. Extra text
            ' is appended only when CheckProductLogin(strOwner) also returns False.
            If bLoginError Then
                'Could be a forgoten password change by the administrator (at eAgentur) or a sales rep
                If Not CheckProductLogin(strOwner) Then
                    SubmitTableCore &= vbCrLf & _T("", Nothing)
                End If
            End If
        End If
    End Function

    ''' <summary>Send the data table as xml to MimevelLive(:3000)</summary>
    ''' <param name="strTableID">Table to send (or "fieldmap" to sync the fieldmap)</param>
    ''' <param name="strTableShort">Short table to send (or "fieldmap" to sync the fieldmap)</param>
    ''' <param name="oOutXml">Requeststream? Wenn angegeben, wird der Requeststream im oOutXml zurückgegeben. Blocking.<br/>
    ''' ist nicht angegeben (Nothing), so wird die Antwort des Servers ignoriert. Non-Blocking.</param>
    ''' <returns>Leerstring, wenn es geklappt hat, ansonsten eine Fehlermeldung</returns>
    Friend Function SubmitTableCoreToMimevelLive(ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strTableShort As String,
                                                ByVal strUser As String, ByVal strOwner As String,
                                                ByVal oBG As clSyncSystem, ByVal oOutXml As clInetTransfer.clRequestStream, ByVal dChangesSinceDate As Date, ByVal strXMLData As String,
                                                ByVal oFiles As IEnumerable(Of clZipFileEntry)) As String
        ' Same contract as SubmitTableCore: "" on success, otherwise a message prefixed with table
        ' and user.
        SubmitTableCoreToMimevelLive = ""

        ' No credentials in the URL on this path; the API key header is added in
        ' GetMimevelLiveApiRequestResponseStream.
        Dim strURL As String = GetXmltransferUrl("/upload")

        Try
            Dim strPassword = Settings.DBProps.UID.Value

            ' The table XML is embedded as the string property "xml". With a zero date,
            ' includeChangesSince is serialised as JSON null.
            Dim json As New JObject(
                New JProperty("async", True),
                New JProperty("client", "ixbeRen"),
                New JProperty("tableId", strTableShort),
                New JProperty("owner", strOwner),
                New JProperty("includeChangesSince", If(dChangesSinceDate <> Nothing, FormatDBDateTimeForSync(dChangesSinceDate), Nothing)),
                New JProperty("doubleXmlEncoding", XmlEncodeDatabaseFields),
                New JProperty("xml", strXMLData))

            ' For fieldmap uploads strTableID is a comma list, so "12,34" becomes ["12","34"] in
            ' FieldmapTables.
            If strTableShort = "fieldmap" Then
                json.Item("FieldmapTables") = New JArray(strTableID.Split(","c))
            End If

            ' Either returns the immediate response or blocks until the server task finishes, as
            ' described at GetMimevelLiveApiJsonWaiting.
            Dim oResponseJson As JToken = GetMimevelLiveApiJsonWaiting(strURL, json, strTableID, oBG)

            ' Value(Of String) yields Nothing for a missing property. A response without "error"
            ' therefore counts as success, because IsNullOrEmpty(Nothing) is True.
            Dim strXMLResult As String = oResponseJson.Value(Of String)("xml")
            SubmitTableCoreToMimevelLive = oResponseJson.Value(Of String)("error")

            Dim oInStream As IO.MemoryStream = Nothing
            ' A missing or empty "xml" leaves oInStream as Nothing, and that Nothing is what the
            ' caller receives as its stream.
            If IsNotEmpty(strXMLResult) Then
                oInStream = New IO.MemoryStream(Encoding.UTF8.GetBytes(strXMLResult))
            End If

            ' Abspeichern
            If Not oOutXml Is Nothing AndAlso String.IsNullOrEmpty(SubmitTableCoreToMimevelLive) Then
                oOutXml.oStream = oInStream
                ' There is no HTTP response object to hand back here, because the XML came from a
                ' JSON property.
                oOutXml.oResponse = Nothing
            End If

            ' The debug log is written from the XML text, so the in-memory stream given to the
            ' caller remains unread.
            If Not oInStream Is Nothing AndAlso IsDebugFlagTrue("XMLTRANSFER", False) Then
                Dim strFileName = clSyncSystem.MakeXmlTransferTempLogFileName(strTableID, strOwner, "upload_response")
                IO.File.WriteAllText(strFileName, strXMLResult)
            End If

        Catch ex As System.Net.WebException
            ' HttpWebRequest throws WebException on error status codes. When the server sent a
            ' body, it is appended below the exception message.
            If (ex.Response IsNot Nothing) Then
                Dim strResponse = clInetTransfer.ReadResponse(ex.Response)
                SubmitTableCoreToMimevelLive = ex.Message & vbCrLf & strResponse
            Else
                SubmitTableCoreToMimevelLive = ex.Message
            End If
            LogException("mdEService.SubmitTableCore", ex)
        Catch ex As Exception
            SubmitTableCoreToMimevelLive = ex.Message
            LogException("mdEService.SubmitTableCore", ex)
        End Try

        If Not String.IsNullOrEmpty(SubmitTableCoreToMimevelLive) Then
            SubmitTableCoreToMimevelLive = "Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableShort & "/" & strUser & " : " & SubmitTableCoreToMimevelLive
        End If
    End Function

    ''' <summary>Lädt eine Tabelle vom Sync-Server (MimevelLive oder XML-Transfer)</summary>
    Public Function DownloadTable(ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String,
                                  ByVal dChangesSinceDate As Date, ByVal oBg As clInetTransfer.IProgress, ByRef lReturnRowsAffected As Integer,
                                  Optional ByVal bCommonData As Boolean = False) As System.Xml.XmlDocument

        ' Username schon definiert?
        Dim strUser As String = If(IsNotEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, strOwner)
        Dim strPWD As String = Settings.DBProps.PWD.Value

        ' Chooses the protocol. The xmltransfer path authenticates with user and password
        ' (SyncUsername, falling back to the owner), while the JSON path uses the sync API key.
        If clSyncSystem.SyncServerIsMimevelLive Then
            DownloadTable = DownloadTableMimevelLive(GetMimevelLiveServerAddress(Nothing), Settings.DBProps.MimevelLiveSyncApiKey.Value, DataBlock, strTableID, strOwner,
                                                    dChangesSinceDate, oBg, lReturnRowsAffected, bCommonData)
        Else
            DownloadTable = DownloadTableXmltransfer(GetWebServerAddress(), strUser, strPWD, DataBlock, strTableID, strOwner,
                                                     dChangesSinceDate, oBg, lReturnRowsAffected, bCommonData)
        End If
    End Function


    ''' <summary>Creates the xml definition of a data table, sends the data to the webserver and sends the stream to our DB</summary>
    ''' <param name="strServerUrl">expect with web protocol and without trailing slash</param>
    ''' <param name="strUser">Der Benutzername für den XMLTransfer</param>
    ''' <param name="strPwd">Das Passwort für den XMLTransfer</param>
    ''' <param name="strTableID">The table to load</param>
    ''' <param name="strOwner">The owner of the table</param>
    ''' <param name="bCommonData">Lade "common" data (e.g. common adress record, fieldmap, Nickname-Liste)</param>
    ''' <param name="lReturnRowsAffected">Returned number of rows affected</param>
    ''' <returns>null/nothing on error, the xmlDocument generated on success</returns>
    Public Function DownloadTableXmltransfer(ByVal strServerUrl As String, ByVal strUser As String, ByVal strPwd As String, ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String,
                                             ByVal dChangesSinceDate As Date, ByVal oBg As clInetTransfer.IProgress, ByRef lReturnRowsAffected As Integer,
                                             Optional ByVal bCommonData As Boolean = False) As System.Xml.XmlDocument

        ' Request zusammenbauen
        Dim strURL As String = MakeResultUri(strServerUrl, XMLTransferApplication) & _
                               "/download.do?username=" & UrlEncode(strUser) & "&password=" & UrlEncode(strPwd) & "&NO_LOGOUT=1" &
                               "&TABLE_ID=" & UrlEncode(strTableID) &
                               "&TABLE_OWNER=" & UrlEncode(strOwner) &
                               "&CORRELATION_ID=" & NextSyncCorrelationId()
        ' Declared outside the Try so the catch can prefer the server's error text over the
        ' exception message.
        Dim strHTMLError As String = ""

        If Not XmlEncodeDatabaseFields Then
            strURL &= "&doubleXmlEncoding=0"
        End If

        Try
            'Mime-Request mit der eigentlichen Query schicken
            Dim Mime As New clMimeData
            ' Identifies the caller as the database's SystemChar rendered as a character, then " -
            ' " and the user id.
            Mime.AddPart("client", Chr(DataBlock.GetDataEngine().DBInfo.SystemChar) & " - " & User.UserID)
            Mime.AddPart("table", strTableID)
            Mime.AddPart("compression", "gzip")
            ' The date part is always sent; how a zero date is written is decided by
            ' FormatDBDateTimeForSync.
            Mime.AddPart("date", FormatDBDateTimeForSync(dChangesSinceDate))
            Mime.AddPart("mode", IIf(bCommonData, "public", "normal"))

            ' deviantOwner is needed when the login name differs from the owner, for example when
            ' SyncUsername is set.
            If strUser <> strOwner Then
                Mime.AddPart("deviantOwner", strOwner)
            End If

            ' Anbindung per Web
            Dim htReq As clInetTransfer = New clInetTransfer(oBg)
            Dim vStream As clInetTransfer.clRequestStream = htReq.GetStream(Mime, strURL, True)
            strHTMLError = htReq.HTMLError

            ' Wenn alles geklappt hat:
            If Not vStream Is Nothing AndAlso Not vStream.oStream Is Nothing Then
                ' The 64 KiB buffered wrapper lets the first bytes of a forward-only network
                ' stream be inspected and then rewound.
                Dim oWrapper = New clSyncSystem.clBufferedReadOnlyStreamWrapper(vStream.oStream, 65536)
                vStream.oStream = oWrapper

                Dim arErrorCheck(9) As Byte
                ' Peeks at 10 bytes and decodes them as ASCII to tell an HTML error page from the
                ' XML payload.
                oWrapper.ReadExactly(arErrorCheck, 0, 10)
                Dim erster = System.Text.Encoding.ASCII.GetString(arErrorCheck)
                ' StartsWithCI also catches "<HTML". The rest of the page is read, and
                ' StripHtmlError extracts the red error text, falling back to the whole page.
                If erster.StartsWithCI("<html") Then
                    erster &= New IO.StreamReader(oWrapper).ReadToEnd
                    Dim strError = clInetTransfer.StripHtmlError(erster, "red")
                    Throw New MimevelException("Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableID & vbCrLf & vbCrLf & Coalesce(strError, erster))
                ElseIf IsEmpty(erster) AndAlso oWrapper.Length = 0 Then
                    Throw New MimevelException("Die Serverantwort war leer (oStream=Nothing)")
                Else
                    ' Rewinding makes XmlDocument.Load see the full response, including the 10
                    ' peeked bytes.
                    oWrapper.Position = 0
                End If

            ElseIf IsNotEmpty(strHTMLError) Then
                Throw New MimevelException(strHTMLError)
            Else
                Throw New MimevelException("Die Serverantwort war leer (oStream=Nothing)")
            End If

            ' Stream konvertieren und abspeichern
            Dim oDocument As New System.Xml.XmlDocument
            oDocument.Load(vStream.oStream)
            vStream.Close()

            ' Integrity check. 120 z:row elements with rows="120" pass, while rows="121" throws. A
            ' missing xml/result/rows node fails the casts with an exception that the catch below
            ' rewraps.
            Dim lRows As Integer = oDocument.GetElementsByTagName("z:row").Count
            Dim lRowsReported As Integer = MakeInt(DirectCast(DirectCast(DirectCast((oDocument.SelectSingleNode("xml")), System.Xml.XmlElement).SelectSingleNode("result"), System.Xml.XmlElement).Attributes.GetNamedItem("rows"), System.Xml.XmlAttribute).Value)
            If (lRows >= 0 AndAlso lRows = lRowsReported) Then
                lReturnRowsAffected = lRows
            Else
                Throw New MimevelException("Die empfangenen Daten sind fehlerhaft (" & lRowsReported & " Datensätze gemeldet, " & lRows & " Datensätze erhalten).")
            End If
            DownloadTableXmltransfer = oDocument
        Catch ex As Exception
            ' Every failure, including the checks above, is rethrown as one MimevelException that
            ' names the table and prefers strHTMLError.
            Throw New MimevelException("Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableID & vbCrLf & vbCrLf & If(IsNotEmpty(strHTMLError), strHTMLError, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Joins four comma lists, drops empty entries and trims each id. Only ids known to TableMap
    ''' are kept, and duplicates across lists stay in the order found.
    ''' </summary>
    Private Function GetAllSyncTables() As String()
        Dim lst As New List(Of String)

        Dim ids = (Settings.DBProps.ExportTables.Value & "," & Settings.DBProps.ImportTables.Value & "," & Settings.DBProps.MasterTables.Value & "," & Settings.DBProps.CommonTables.Value).Split(","c, StringSplitOptions.RemoveEmptyEntries)
        For Each tableId In ids
            tableId = MakeText(tableId).Trim
            If TableMap.ContainsKey(tableId) Then
                lst.Add(tableId)
            End If
        Next

        Return lst.ToArray
    End Function

    ''' <summary>
    ''' Throws clSyncException on any failure. A cancelled wait returns Nothing, so reading "xml"
    ''' then fails and is rethrown the same way.
    ''' </summary>
    Public Function DownloadTableMimevelLive(ByVal strServerUrl As String, ByVal strApiKey As String, ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String,
                                             ByVal dChangesSinceDate As Date, ByVal oBg As clInetTransfer.IProgress, ByRef lReturnRowsAffected As Integer,
                                             Optional ByVal bCommonData As Boolean = False) As System.Xml.XmlDocument

        ' Request zusammenbauen
        Dim strHTMLError As String = ""

        'We need a socket listener before we create the http web request
        StartMimevelLiveSocketListener(strServerUrl)

        Try
            Dim strURL As String = MakeResultUri(strServerUrl, MimevelLiveXMLTransferApplication) & _
                                   "/download"
            Dim strPassword = Settings.DBProps.UID.Value
            CreateHttpWebRequest(strURL)

            Dim json As New JObject(
                New JProperty("async", True),
                New JProperty("owner", strOwner),
                New JProperty("tableId", strTableID),
                New JProperty("changesSinceDate", FormatDBDateTimeForSync(dChangesSinceDate)),
                New JProperty("downloadCommonData", bCommonData),
                New JProperty("client", "ixbeRen"),
                New JProperty("doubleXmlEncoding", XmlEncodeDatabaseFields))

            ' A fieldmap download requests the fieldmaps of all configured sync tables from
            ' GetAllSyncTables.
            If strTableID = "fieldmap" Then
                json.Item("FieldmapTables") = New JArray(GetAllSyncTables())
            End If

            Dim oResponseJson As JToken = GetMimevelLiveApiJsonWaiting(strURL, json, strTableID, oBg)

            Dim strXMLResult As String = oResponseJson.Value(Of String)("xml")

            Dim oDocument As New System.Xml.XmlDocument()
            ' LoadXml needs the whole document as one string; a missing "xml" property makes it
            ' throw, and the catch below reports that.
            oDocument.LoadXml(strXMLResult)

            Dim lRows As Integer = oDocument.GetElementsByTagName("z:row").Count
            Dim lRowsReported As Integer = MakeInt(DirectCast(DirectCast(DirectCast((oDocument.SelectSingleNode("xml")), System.Xml.XmlElement).SelectSingleNode("result"), System.Xml.XmlElement).Attributes.GetNamedItem("rows"), System.Xml.XmlAttribute).Value)
            If (lRows >= 0 AndAlso lRows = lRowsReported) Then
                lReturnRowsAffected = lRows
            Else
                Throw New clSyncSystem.clSyncException("Die empfangenen Daten sind fehlerhaft (" & lRowsReported & " Datensätze gemeldet, " & lRows & " Datensätze erhalten).")
            End If
            DownloadTableMimevelLive = oDocument
        Catch ex As System.Net.WebException
            ' When the server sent an error body, only that body replaces ex.Message in the final
            ' text.
            If (ex.Response IsNot Nothing) Then
                Dim strResponse = clInetTransfer.ReadResponse(ex.Response)
                strHTMLError = strResponse
            End If
            Throw New clSyncSystem.clSyncException("Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableID & vbCrLf & vbCrLf & If(IsNotEmpty(strHTMLError), strHTMLError, ex.Message))
        Catch ex As Exception
            Throw New clSyncSystem.clSyncException("Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableID & vbCrLf & vbCrLf & If(IsNotEmpty(strHTMLError), strHTMLError, ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Anything other than state "success", including a missing state, is treated as a queued task
    ''' whose "id" is then awaited. The nested Uri reduces the request URL to scheme, host and port,
    ''' because the task path is rebuilt from the root.
    ''' </summary>
    Private Function GetMimevelLiveApiJsonWaiting(ByVal strRequestUrl As String, ByVal oJsonBody As JObject, ByVal strTableID As String, ByVal oProgress As clInetTransfer.IProgress) As JObject

        Dim oResultImmediate = GetJObjectFromStream(GetMimevelLiveApiRequestResponseStream(strRequestUrl, oJsonBody, strTableID))
        If oResultImmediate.Value(Of String)("state") <> "success" Then
            Dim strTaskID = oResultImmediate.Value(Of String)("id")
            Return GetMimevelLiveTaskStatusWaitingForSuccess(New Uri(New Uri(strRequestUrl), "/").ToString, strTaskID, oProgress)
        Else
            Return oResultImmediate
        End If
    End Function


    ''' <summary>
    ''' The task status URL is the base address joined with the task path and the task id.
    ''' </summary>
    Private Function GetMimevelLiveTaskUri(ByVal strServerUrl As String, ByVal strTaskID As String) As String
        Return MakeResultUri(strServerUrl, "/backoffice/api/v1/task/" & strTaskID)
    End Function

    ''' <summary>
    ''' Reuses the shared listener while it is connected; otherwise a new client for strServerUrl
    ''' replaces it.
    ''' </summary>
    Public Sub StartMimevelLiveSocketListener(ByVal strServerUrl As String)
        If goMimevelLiveSocketListener Is Nothing OrElse Not goMimevelLiveSocketListener.Connected Then
            goMimevelLiveSocketListener = New clSocketIOClient(strServerUrl)
        End If
    End Sub

    ''' <summary>
    ''' Waits in two phases: socket events first, then HTTP polling, which is the fallback whenever
    ''' no usable event payload arrives.
    ''' </summary>
    Private Function GetMimevelLiveTaskStatusWaitingForSuccess(ByVal strServerUrl As String, ByVal strTaskID As String, ByVal oProgress As clInetTransfer.IProgress) As JObject
        If goMimevelLiveSocketListener Is Nothing OrElse Not goMimevelLiveSocketListener.Connected Then
            StartMimevelLiveSocketListener(strServerUrl)
        End If

        ' resultEvent is set by taskComplete and errorEvent by taskError; the handler writes
        ' [error] before setting errorEvent.
        Dim resultEvent As New Threading.ManualResetEvent(False)
        Dim errorEvent As New Threading.ManualResetEvent(False)
        Dim [error] As JObject = Nothing
        ' Each call adds another handler to the shared listener's MessageReceived event.
        AddHandler goMimevelLiveSocketListener.MessageReceived,
            Sub(eventName As String, payloads As JArray)
                If eventName = "taskComplete" Then
                    resultEvent.Set()
                ElseIf eventName = "taskError" Then
                    [error] = payloads(0)
                    errorEvent.Set()
                End If
            End Sub

        ' When no taskComplete arrives within 5 seconds, the result is fetched by polling instead.
        If Not resultEvent.WaitOne(5000) Then
            Return GetMimevelLiveTaskStatusWaitingForSuccessPolling(strServerUrl, strTaskID, oProgress)
        End If

        ' After taskComplete, waits in one-second steps for up to five minutes. It checks
        ' cancellation each step and returns Nothing when cancelled, leaving early only once
        ' taskError has been signalled.
        Dim tStart = Date.Now
        While Date.Now.Subtract(tStart).TotalMinutes < 5
            If oProgress.CancellationPending Then
                Return Nothing
            End If

            If errorEvent.WaitOne(New TimeSpan(0, 0, 1)) Then Exit While
        End While

        ' An error payload with an "error" text throws it. A payload whose state is "success" is
        ' itself returned as the result.
        If [error] IsNot Nothing Then
            Dim strError = [error].Value(Of String)("error")
            If strError IsNot Nothing Then
                Throw New MimevelException(strError)
            End If

            Dim state = [error].Value(Of String)("state")
            If state = "success" Then
                'was already success on creation
                Return [error]
            End If
        End If

        ' All other outcomes take the final task JSON from polling.
        Return GetMimevelLiveTaskStatusWaitingForSuccessPolling(strServerUrl, strTaskID, oProgress)

    End Function

    ''' <summary>
    ''' Returns the task JSON once state is "success", throws on any "error" text, and returns
    ''' Nothing if cancelled.
    ''' </summary>
    Private Function GetMimevelLiveTaskStatusWaitingForSuccessPolling(ByVal strServerUrl As String, ByVal strTaskID As String, ByVal oProgress As clInetTransfer.IProgress) As JObject
        Threading.Thread.Sleep(100)
        Dim strLastMessage = ""
        Do While Not oProgress.CancellationPending
            ' A GET without a body; the empty table id only affects the wording of an HTML error
            ' message.
            Dim oTaskJson = GetJObjectFromStream(GetMimevelLiveApiRequestResponseStream(GetMimevelLiveTaskUri(strServerUrl, strTaskID), Nothing, ""))

            Dim strError = oTaskJson.Value(Of String)("error")
            If strError IsNot Nothing Then
                Throw New MimevelException(strError)
            End If

            Dim strState = oTaskJson.Value(Of String)("state")
            If strState = "success" Then
                Return oTaskJson
            End If

            Dim strMessage = oTaskJson.Value(Of String)("message")
            ' Progress is reported only when the server message changes, so repeated polls do not
            ' flood the status display.
            If strLastMessage <> strMessage Then
                oProgress.NotifyStatus("Warte auf Server: " & strMessage & " (" & strState & ")")
                strLastMessage = strMessage
            End If

            ' DoEvents lets a UI thread keep processing messages between polls. The loop then
            ' sleeps 250 ms, the value of MaxTicketsPerRequest.
            Application.DoEvents()
            Threading.Thread.Sleep(MaxTicketsPerRequest)
        Loop

        Return Nothing

    End Function


    Private Function GetMimevelLiveApiRequestResponseStream(ByVal strRequest As String, ByVal oJsonBody As JObject,
                                                           ByVal strTableID As String) As IO.Stream

        Dim oReq = CreateHttpWebRequest(strRequest)
        ' Accept announces gzip or JSON; the response body is read below either way.
        oReq.Accept = "application/gzip;application/json"

        ' Every API request, whether a POST or a status poll, is authorised by this key header.
        oReq.Headers.Add("x-api-key", Settings.DBProps.MimevelLiveSyncApiKey.Value)

        ' With a body the request becomes a JSON POST; without one, the method stays as
        ' CreateHttpWebRequest left it.
        If oJsonBody IsNot Nothing Then
            'post json
            Dim bytes = Encoding.UTF8.GetBytes(oJsonBody.ToString())

            oReq.Method = "POST"
            oReq.ContentType = "application/json"
            ' ContentLength is the UTF-8 byte count, not the character count: "ü" counts as 2
            ' bytes.
            oReq.ContentLength = bytes.Length
            Using outStream As IO.Stream = oReq.GetRequestStream
                outStream.Write(bytes, 0, bytes.Length)
            End Using
        End If


        ' GetResponse throws WebException on HTTP error codes, which the download and upload
        ' callers catch separately.
        Dim vStream As New clSyncSystem.clBufferedReadOnlyStreamWrapper(oReq.GetResponse.GetResponseStream, 65536)

        ' Same 10-byte HTML peek and rewind as in DownloadTableXmltransfer, so the returned
        ' wrapper starts at position 0.
        Dim arErrorCheck(9) As Byte
        vStream.ReadExactly(arErrorCheck, 0, 10)
        Dim erster = System.Text.Encoding.ASCII.GetString(arErrorCheck)
        If erster.StartsWithCI("<html") Then
            erster &= New IO.StreamReader(vStream).ReadToEnd
            Dim strError = clInetTransfer.StripHtmlError(erster, "red")
            Throw New MimevelException("Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableID & vbCrLf & vbCrLf & Coalesce(strError, erster))
        ElseIf IsEmpty(erster) AndAlso vStream.Length = 0 Then
            Throw New MimevelException("Die Serverantwort war leer (oStream=Nothing)")
        Else
            vStream.Position = 0
        End If

        Return vStream

    End Function

    ''' <summary>
    ''' JObject.Load reads one JSON object and throws if the top-level token is an array or a value.
    ''' The stream stays open unless bCloseStream is True.
    ''' </summary>
    Private Function GetJObjectFromStream(ByVal oStream As IO.Stream, Optional ByVal bCloseStream As Boolean = False) As JObject
        Dim oJsonTextReader = New Newtonsoft.Json.JsonTextReader(New System.IO.StreamReader(oStream, Encoding.UTF8))

        GetJObjectFromStream = JObject.Load(oJsonTextReader)

        If bCloseStream Then oStream.Close()
    End Function

    ''' <summary>Läuft alle IDs der in der Tabelle vorhandenen Records durch.</summary>
    ''' <param name="DataBlock">Database manager</param>
    ''' <param name="strTableID">(absolute) Tabellengruppennummer</param>
    ''' <param name="strOwner">Besitzer der Tabelle</param>
    ''' <returns>Null bei einem Fehler</returns>
    Public Function DownloadTableIDs(ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String) As System.Xml.XmlDocument

        ' Username schon definiert?
        Dim strUser As String = If(IsNotEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, strOwner)

        ' Public table immer mit eAgentur-Password
        Dim strPWD As String
        ' ContainsKey is checked first, so GetOwnerType is asked only about ids that TableMap
        ' knows.
        If DataBlock.TableMap.ContainsKey(strTableID) AndAlso DataBlock.TableMap.GetOwnerType(strTableID) = mdFieldmap.enOwnerType.enOwnerMimevel Then
            strPWD = "<PUBLIC_TABLE_PASSWORD>"
        Else
            strPWD = Settings.DBProps.PWD.Value
        End If

        ' Request zusammenbauen
        Dim strURL As String = Settings.DBProps.WebServerAddress.Value & _
                               "/xmltransfer/download.do?username=" & UrlEncode(strUser) & "&password=" & UrlEncode(strPWD) & "&NO_LOGOUT=1"
        ' Mime-Request mit der eigentlichen Query schicken
        Dim Mime As New clMimeData
        Mime.AddPart("client", Chr(DataBlock.GetDataEngine().DBInfo.SystemChar) & " - " & User.UserID)
        Mime.AddPart("table", strTableID)
        Mime.AddPart("compression", "gzip")
        Mime.AddPart("mode", "normal")
        ' Requests only ids and change columns, including deleted records, rather than full rows.
        Mime.AddPart("deletedmode", "present")
        Mime.AddPart("onlyIdAndChangedColumns", "true")

        If strUser <> strOwner Then
            Mime.AddPart("deviantOwner", strOwner)
        End If

        ' Anbindung per Web
        Dim htReq As New clInetTransfer(Nothing)
        Dim vStream As clInetTransfer.clRequestStream = htReq.GetStream(Mime, strURL, True)
        Dim strHTMLError As String = htReq.HTMLError

        ' Wenn alles geklappt hat:
        If Not vStream Is Nothing Then
            ' Stream konvertieren und abspeichern
            Dim oDocument As New System.Xml.XmlDocument
            oDocument.Load(vStream.oStream)
            vStream.Close()
            Dim lRows As Integer = oDocument.GetElementsByTagName("z:row").Count
            Dim lRowsReported As Integer = MakeInt(DirectCast(DirectCast(DirectCast((oDocument.SelectSingleNode("xml")), System.Xml.XmlElement).SelectSingleNode("result"), System.Xml.XmlElement).Attributes.GetNamedItem("rows"), System.Xml.XmlAttribute).Value)

            ' Schauen, was passiert ist
            DownloadTableIDs = oDocument
        Else
            ' Nothing is returned only when GetStream produced no request stream.
            DownloadTableIDs = Nothing
        End If
    End Function


    ''' <summary>
    ''' Opens a local export file as an XML reader, choosing decompression by the file suffix.
    ''' </summary>
    Public Function ImportTable_XMLStream(ByVal strFileName As String) As clInetTransfer.clRequestStream
        ImportTable_XMLStream = New clInetTransfer.clRequestStream
        Dim fileStream As IO.Stream = IO.File.OpenRead(strFileName)
        ' ToLower makes the suffix test case-insensitive. GZip input is read through a 2 MiB
        ' buffer.
        If strFileName.ToLower.EndsWith("gz") Then
            ImportTable_XMLStream.oStream = New ICSharpCode.SharpZipLib.GZip.GZipInputStream(fileStream, 2 * 1024 * 1024)
        ElseIf strFileName.ToLower.EndsWith("zip") Then
            Dim zip As New ICSharpCode.SharpZipLib.Zip.ZipInputStream(fileStream)
            ' Only the first entry of a zip archive is read as the XML source.
            zip.GetNextEntry()
            ImportTable_XMLStream.oStream = zip
        Else
            ImportTable_XMLStream.oStream = fileStream
        End If
        ' The reader wraps the decompressed stream, and the returned clRequestStream holds the
        ' open file handle.
        ImportTable_XMLStream.oXmlReader = New System.Xml.XmlTextReader(ImportTable_XMLStream.oStream)
    End Function

    ''' <summary>
    ''' A timestamp to the second plus an underscore and the counter, so two calls within the same
    ''' second still get different ids.
    ''' </summary>
    Private Function NextSyncCorrelationId() As String
        'We need to generate unique timestamp identifers for every xmltransfer stream
        Return Date.Now.ToString("yyyy-MM-dd-HHmmss_") & Interlocked.Increment(mlSyncCorrelationId)
    End Function

    ''' <summary>Erzeugt einen Download-Stream, der an den Client geschickt werden soll.</summary>
    ''' <param name="DataBlock">Datenbankzugriff</param>
    ''' <param name="strTableID">ID der Tabelle (i.d.R. absolute DB-Tablegroup-Nummer)</param>
    ''' <param name="strOwner">Besitzer der Daten (i.d.R. Produkt-ID)</param>
    ''' <param name="dChangesSinceDate">Datenatz nur übetragen, wenn er nach oder an diesem Datum geändert wurde (oder Datum 0, oder Date.Min, wenn komplette Tabelle gewünscht)</param>
    ''' <param name="nMaxDownloadRecords">Maximalgröße der Page? (0=soviel wie möglich - Performancenachteile!)</param>
    ''' <returns>Stream/Nothing bei einem Fehler</returns>
    Public Function DownloadTable_XMLStream(ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String,
                                            ByVal dChangesSinceDate As Date, ByVal nMaxDownloadRecords As Integer, ByVal strContinuationID As String,
                                            ByVal oBg As clSyncSystem,
                                            ByVal bCommonData As Boolean, ByVal bOnlyDeleted As Boolean) As clInetTransfer.clRequestStream

        ' Username schon definiert?
        Dim strUser As String = If(IsNotEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, strOwner)
        Dim strPWD As String = Settings.DBProps.PWD.Value

        ' Resolves the server address and credentials, then delegates to the overload that takes
        ' them explicitly.
        Return DownloadTable_XMLStream(GetWebServerAddress(), strUser, strPWD, DataBlock, strTableID, strOwner, dChangesSinceDate, nMaxDownloadRecords,
                                       strContinuationID, oBg, bCommonData, bOnlyDeleted)

    End Function

End Module
