Option Compare Text

Imports System.Text
Imports Newtonsoft.Json.Linq
Imports mimevel.common.Exceptions

Partial Public Module mdEService

    ''' <summary> Hängt den Pfad einer Anwendung an die Serveradresse an, mit genau einem Schrägstrich dazwischen. </summary>
    Friend Function MakeResultUri(ByVal strServerUrl As String, ByVal strApplication As String) As String
        Return MakeText(strServerUrl).TrimEnd("/"c) & "/" & MakeText(strApplication).TrimStart("/"c)
    End Function

    ''' <summary> URL-Parameter: der Server schickt nur Änderungen ab diesem Datum zurück. </summary>
    Friend Function FormatInfoChangesSince(ByVal dChangesSinceDate As Date) As String
        Return "&CHANGES_SINCE=" & UrlEncode(FormatDBDateTimeForSync(dChangesSinceDate))
    End Function

    ''' <summary> Pfad eines Aufrufs der EService-API der Middleware (relativ zu "/eAgenturMW/"). </summary>
    Friend Function EServiceUri(ByVal strAction As String) As String
        Return "service/eservice/" & MakeText(strAction).TrimStart("/"c)
    End Function

    ''' <summary> Prüft, ob sich der Sync-Benutzer für den Besitzer (Produkt) am XML-Transfer-Server anmelden kann. </summary>
    Public Function CheckProductLogin(ByVal strOwner As String) As Boolean
        Dim strUser As String = If(IsNotEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, strOwner)
        Try
            Dim strAnswer As String = CreateWebClient().DownloadString(GetXmltransferUrl("/login.do") &
                                                                     "?username=" & UrlEncode(strUser) & "&password=" & UrlEncode(Settings.DBProps.PWD.Value) &
                                                                     "&TABLE_OWNER=" & UrlEncode(strOwner))
            Return Not strAnswer.Contains("Ihre Anmeldung ist leider fehlgeschlagen")
        Catch ex As System.Net.WebException
            LogException("mdEService.CheckProductLogin", ex)
            Return False
        End Try
    End Function

    ''' <summary> Die lokale Zeile zu einer Server-Zeile; gibt es sie lokal noch nicht, hat sie den Status enPreparedForAdding. </summary>
    Private Function EvaluateRowDiff(ByVal DataBlock As clDataBlock, ByVal rdServerRow As clRowData) As clRowData
        Return DataBlock.QueryRow(rdServerRow.Identifier, False)
    End Function

    ''' <summary>Lädt eine Seite einer Tabelle vom Sync-Server als Stream (mit XmlReader) für den Import.</summary>
    ''' <param name="strContinuationID">Fortsetzungskennung der vorigen Seite (leer für die erste Seite)</param>
    ''' <param name="bOnlyDeleted">nur die gelöschten Datensätze laden</param>
    Public Function DownloadTable_XMLStream(ByVal strServerUrl As String, ByVal strUser As String, ByVal strPWD As String,
                                            ByVal DataBlock As clDataBlock, ByVal strTableID As String, ByVal strOwner As String,
                                            ByVal dChangesSinceDate As Date, ByVal nMaxDownloadRecords As Integer, ByVal strContinuationID As String,
                                            ByVal oBg As clSyncSystem,
                                            ByVal bCommonData As Boolean, ByVal bOnlyDeleted As Boolean) As clInetTransfer.clRequestStream
        Dim oResult As clInetTransfer.clRequestStream
        If clSyncSystem.SyncServerIsMimevelLive Then
            Dim lRows As Integer = 0
            Dim oDocument As System.Xml.XmlDocument = DownloadTableMimevelLive(strServerUrl, Settings.DBProps.MimevelLiveSyncApiKey.Value, DataBlock, strTableID, strOwner,
                                                                             dChangesSinceDate, oBg, lRows, bCommonData)
            oResult = New clInetTransfer.clRequestStream With {.oStream = New IO.MemoryStream(Encoding.UTF8.GetBytes(oDocument.OuterXml))}
        Else
            Dim strURL As String = MakeResultUri(strServerUrl, XMLTransferApplication) &
                                   "/download.do?username=" & UrlEncode(strUser) & "&password=" & UrlEncode(strPWD) & "&NO_LOGOUT=1" &
                                   "&TABLE_ID=" & UrlEncode(strTableID) &
                                   "&TABLE_OWNER=" & UrlEncode(strOwner) &
                                   "&CORRELATION_ID=" & NextSyncCorrelationId()
            If Not XmlEncodeDatabaseFields Then
                strURL &= "&doubleXmlEncoding=0"
            End If

            Dim Mime As New clMimeData
            Mime.AddPart("client", Chr(DataBlock.GetDataEngine().DBInfo.SystemChar) & " - " & User.UserID)
            Mime.AddPart("table", strTableID)
            Mime.AddPart("compression", "gzip")
            Mime.AddPart("date", FormatDBDateTimeForSync(dChangesSinceDate))
            Mime.AddPart("mode", If(bOnlyDeleted, "deleted", If(bCommonData, "public", "normal")))
            Mime.AddPart("maxRecords", CStr(nMaxDownloadRecords))
            If IsNotEmpty(strContinuationID) Then Mime.AddPart("continuationID", strContinuationID)
            If strUser <> strOwner Then
                Mime.AddPart("deviantOwner", strOwner)
            End If

            Dim htReq As New clInetTransfer(oBg)
            oResult = htReq.GetStream(Mime, strURL, True)
            If oResult Is Nothing OrElse oResult.oStream Is Nothing Then
                Throw New MimevelException("Es ist ein Fehler bei der Kommunikation aufgetreten. Tabelle: " & strTableID & vbCrLf & vbCrLf & Coalesce(htReq.HTMLError, "Die Serverantwort war leer (oStream=Nothing)"))
            End If
            If IsDebugFlagTrue("XMLTRANSFER", False) Then
                Dim strFileName = clSyncSystem.MakeXmlTransferTempLogFileName(strTableID, strOwner, "download")
                Using file = New IO.FileStream(strFileName, IO.FileMode.Create, IO.FileAccess.ReadWrite)
                    CopyStream(oResult.oStream, file)
                End Using
                oResult.oStream = New IO.FileStream(strFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            End If
        End If
        oResult.oXmlReader = New System.Xml.XmlTextReader(oResult.oStream) With {.XmlResolver = Nothing}
        Return oResult
    End Function

    ''' <summary>
    ''' Überträgt den Code der Datenbank (Scripte mit Projektdatei und die Zusatzdateien) als Zip mit dem
    ''' Änderungsgrund an die Codeverwaltung des Sync-Servers, abgelegt unter strTarget.
    ''' </summary>
    ''' <returns>die Antwort des Servers, bei einem Fehler eine Meldung, die mit "Es ist ein Fehler " beginnt</returns>
    Public Function SubmitCodeBase(ByVal DataBlock As clDataBlock, ByVal strMessage As String, ByVal strTarget As String,
                                   ByVal oCodeItems As clCodeItems, ByVal colAdditionalFiles As Dictionary(Of String, String)) As String
        Dim dictFiles As New Dictionary(Of String, Byte())
        For Each oCode As clCodeItems.clCode In oCodeItems
            dictFiles(oCode.Name) = Encoding.UTF8.GetBytes(MakeText(oCode.GetCode(DataBlock, False)))
        Next
        If colAdditionalFiles IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, String) In colAdditionalFiles
                dictFiles(kvp.Key) = Encoding.UTF8.GetBytes(MakeText(kvp.Value))
            Next
        End If
        Dim arrZip As Byte()
        Using oBuffer As New IO.MemoryStream
            Using oZip = StreamZip(oBuffer, dictFiles)
                oZip.Finish()
            End Using
            arrZip = oBuffer.ToArray()
        End Using

        Dim oMime As New clMimeData
        oMime.AddPart("target", strTarget)
        oMime.AddPart("message", strMessage)
        oMime.AddPart("user", User.UserID)
        oMime.AddFile("code.zip", "application/zip", arrZip)
        Dim strUser As String = If(IsNotEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, Settings.DBProps.UID.Value)
        Try
            Return clInetTransfer.PostForm(oMime, GetXmltransferUrl("/codemanager.do") & "?username=" & UrlEncode(strUser) & "&password=" & UrlEncode(Settings.DBProps.PWD.Value) &
                                           "&TARGET=" & UrlEncode(strTarget))
        Catch ex As Exception
            LogException("mdEService.SubmitCodeBase", ex)
            Return "Es ist ein Fehler bei der Übertragung aufgetreten: " & ex.Message
        End Try
    End Function

    ''' <summary> Holt von der Middleware den Anmeldelink eines Kunden (Tabelle 10) für das Kundenportal. </summary>
    ''' <param name="bWebLogin">strLogin ist ein Web-Login (sonst die Kundennummer)</param>
    ''' <param name="strLoginForEmployee">Web-Login, mit dem stellvertretend angemeldet wird</param>
    ''' <param name="bThrowOnError">Fehler weitergeben (sonst protokollieren und leer zurückgeben)</param>
    Public Function GetEAgenturKundenWebLink(ByVal strLogin As String, ByVal strPassword As String, ByVal bWebLogin As Boolean,
                                             ByVal strLoginForEmployee As String, Optional ByVal bThrowOnError As Boolean = False) As String
        Return GetEAgenturWebLink(xtbl.KU.TableID, strLogin, "", strPassword, bWebLogin, strLoginForEmployee, bThrowOnError)
    End Function

    ''' <summary> Holt von der Middleware den Anmeldelink eines Vermittlers (Tabelle 50) im Mandanten strMandant für das Portal. </summary>
    Public Function GetEAgenturWebLinkNeu(ByVal strLogin As String, ByVal strMandant As String, ByVal strPassword As String, ByVal bWebLogin As Boolean,
                                          ByVal strLoginForEmployee As String, Optional ByVal bThrowOnError As Boolean = False) As String
        Return GetEAgenturWebLink("50", strLogin, strMandant, strPassword, bWebLogin, strLoginForEmployee, bThrowOnError)
    End Function

    Private Function GetEAgenturWebLink(ByVal strTableID As String, ByVal strLogin As String, ByVal strMandant As String, ByVal strPassword As String,
                                        ByVal bWebLogin As Boolean, ByVal strLoginForEmployee As String, Optional ByVal bThrowOnError As Boolean = False) As String
        Dim oBody As New JObject(New JProperty("table", strTableID), New JProperty("login", strLogin), New JProperty("mandant", strMandant),
                                 New JProperty("password", strPassword), New JProperty("weblogin", bWebLogin), New JProperty("employee", strLoginForEmployee))
        Try
            Dim oAnswer As JObject = TryParseJsonHash(MakeText(ExecuteMwApiMethod("action/weblink", Encoding.UTF8.GetBytes(oBody.ToString()), "application/json")), False)
            If oAnswer Is Nothing OrElse oAnswer("data") Is Nothing Then Return ""
            Return MakeText(oAnswer("data")("link"))
        Catch ex As Exception When Not bThrowOnError
            LogException("mdEService.GetEAgenturWebLink", ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Ruft die EService-API der Middleware synchron auf (JSON-Nutzlast, ohne Nutzlast als GET) und gibt den Wert
    ''' strResultKey der Antwort zurück (auf oberster Ebene oder unter "data").
    ''' </summary>
    Public Function CallEServiceApi(Of T)(ByVal strUri As String, ByVal oPayload As JObject, ByVal strResultKey As String) As T
        Dim arrPayload As Byte() = If(oPayload Is Nothing, Nothing, Encoding.UTF8.GetBytes(oPayload.ToString()))
        ' Eigener Task, damit das Warten im UI-Thread nicht auf dessen Synchronisationskontext blockiert.
        Dim arrAnswer As Byte() = Threading.Tasks.Task.Run(Function() CallEServiceApiAsync(EServiceUri(strUri), arrPayload, "application/json")).Result
        Dim oJson As JObject = JObject.Parse(Encoding.UTF8.GetString(arrAnswer))
        Dim oToken As JToken = oJson(strResultKey)
        If oToken Is Nothing AndAlso TypeOf oJson("data") Is JObject Then oToken = oJson("data")(strResultKey)
        If oToken Is Nothing Then Return Nothing
        Return oToken.ToObject(Of T)()
    End Function

End Module
