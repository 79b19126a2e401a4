Option Compare Text

Imports System.ServiceModel
Imports System.Text
Imports Newtonsoft.Json.Linq

Partial Public Module mdEService

    ''' <summary> Bindung für einen SOAP-Dienst: mit TLS, wenn die Adresse https ist. </summary>
    Private Function CreateSoapBinding(ByVal strUrl As String) As BasicHttpBinding
        Dim oMode As BasicHttpSecurityMode = If(strUrl.StartsWith("https:", StringComparison.OrdinalIgnoreCase), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.None)
        Return New BasicHttpBinding(oMode) With {.MaxReceivedMessageSize = Integer.MaxValue, .MaxBufferSize = Integer.MaxValue, .AllowCookies = True}
    End Function

    ''' <summary> SOAP-Dienst der Middleware (Archiv, Sms, Contact) unter der eingestellten Middleware-Adresse. </summary>
    Private Function GetSoapServiceUrl(ByVal strService As String) As String
        Return GetMWServerAddress("/axis/services/" & strService)
    End Function

    Private Function GetSoapUser() As String
        Return If(IsNotEmpty(Settings.DBProps.SyncUsername.Value), Settings.DBProps.SyncUsername.Value, Settings.DBProps.UID.Value)
    End Function

    Private Function CreateArchivClient() As telviRio.Archiv.ArchivClient
        Dim strUrl As String = GetSoapServiceUrl("Archiv")
        Return New telviRio.Archiv.ArchivClient(CreateSoapBinding(strUrl), New EndpointAddress(strUrl))
    End Function

    ''' <summary> Empfänger im Postfach des Servers: "~" und die Nummer für Vermittler (50), "#" und die Nummer für Kunden (10). </summary>
    Private Function GetInboxRecipient(ByVal ri As clRowIdentifier) As String
        Return If(ri.TableID = xtbl.BE.TableID, "~", "#") & ri.Key
    End Function

    ''' <summary> Versendet eine SMS über den SMS-Dienst; leere Rückgabe heißt Erfolg, sonst die Meldungen des Dienstes. </summary>
    Public Function SendSMS(ByVal strNumber As String, ByVal strText As String, Optional ByVal bThrowErrors As Boolean = False) As String
        Try
            Dim strUrl As String = GetSoapServiceUrl("Sms")
            Dim oClient As New telviRio.Sms.SmsClient(CreateSoapBinding(strUrl), New EndpointAddress(strUrl))
            Dim oAnswer = Threading.Tasks.Task.Run(Function() oClient.sendSMSAsync(GetSoapUser(), Settings.DBProps.PWD.Value, {strNumber}, strText)).Result
            Return String.Join(vbNewLine, If(oAnswer.sendSMSReturn, {}).Where(Function(s) IsNotEmpty(s)))
        Catch ex As AggregateException When Not bThrowErrors
            LogException("mdEService.SendSMS", ex.InnerException)
            Return ex.InnerException.Message
        Catch ex As AggregateException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary> Anzahl der ungelesenen Dokumente im Postfach des Vermittlers strBeNr. </summary>
    Public Function GetUnreadDocuments(ByVal strBeNr As String) As Integer
        Dim strUrl As String = GetSoapServiceUrl("Contact")
        Dim oClient As New telviRio.Contact.ContactClient(CreateSoapBinding(strUrl), New EndpointAddress(strUrl))
        Dim strContact As String = GetInboxRecipient(New clRowIdentifier(strBeNr, xtbl.BE.Table))
        Return Threading.Tasks.Task.Run(Function() oClient.getUnreadDocCountAsync(GetSoapUser(), Settings.DBProps.PWD.Value, strContact)).Result.getUnreadDocCountReturn
    End Function

    ''' <summary> Zeigt die Adresse in Google Maps im Browser. </summary>
    Public Sub ShowGoogleMaps(ByVal strStreet As String, ByVal strZIP As String, ByVal strCity As String)
        mdTools.ShellExecute("open", "https://www.google.com/maps/search/?api=1&query=" & UrlEncode(strStreet & ", " & strZIP & " " & strCity, Encoding.UTF8))
    End Sub

    ''' <summary> Stellt ein Dokument in das Postfach eines Vermittlers (Nummer strBeNr). </summary>
    Public Function SubmitDocumentPlus(ByVal strFileName As String, ByVal strBeNr As String, ByVal strDescription As String, ByVal dSendDate As Date,
                                       ByVal strPrettyFileName As String, ByVal strMailSubject As String, ByVal strMailBody As String, ByVal strSMSText As String,
                                       ByVal bSendEMail As Boolean, ByVal bSendSMS As Boolean) As Integer
        Return SubmitDocumentPlus(strFileName, {New clRowIdentifier(strBeNr, xtbl.BE.Table)}, strDescription, dSendDate, strPrettyFileName,
                                  strMailSubject, strMailBody, strSMSText, bSendEMail, bSendSMS, "", "text")
    End Function

    ''' <summary>
    ''' Lädt die Datei in die Postfächer der Empfänger hoch (Versand ab dSendDate, auf Wunsch mit E-Mail- und SMS-Benachrichtigung).
    ''' </summary>
    ''' <param name="strBodyType">"text" oder "text/html" für den E-Mail-Text</param>
    ''' <returns>die Dokument-ID des Servers, -1 bei einem Fehler</returns>
    Public Function SubmitDocumentPlus(ByVal strFileName As String, ByVal arrRecipients As clRowIdentifier(), ByVal strDescription As String, ByVal dSendDate As Date,
                                       ByVal strPrettyFileName As String, ByVal strMailSubject As String, ByVal strMailBody As String, ByVal strSMSText As String,
                                       ByVal bSendEMail As Boolean, ByVal bSendSMS As Boolean, ByVal strEMailFrom As String, ByVal strBodyType As String) As Integer
        Try
            Dim strDocName As String = If(IsNotEmpty(strPrettyFileName), strPrettyFileName, IO.Path.GetFileName(strFileName))
            Dim arrDocument As Byte() = clArchiveStorage.ReadAllBytes(strFileName)
            Dim dDelivery As Date = If(dSendDate = Nothing, Now, dSendDate)
            Dim nFlags As Integer = If(bSendEMail, 1, 0) Or If(bSendSMS, 2, 0)
            Dim oClient = CreateArchivClient()
            Dim oAnswer = Threading.Tasks.Task.Run(Function() oClient.uploadExAsync(GetSoapUser(), Settings.DBProps.PWD.Value, Nothing,
                                                                                    arrRecipients.Select(AddressOf GetInboxRecipient).ToArray(), clMimeData.GetMimeType(strDocName),
                                                                                    strDocName, strDescription, Date.MaxValue, dDelivery, arrDocument, strEMailFrom,
                                                                                    strMailSubject, strMailBody, strBodyType, strSMSText, nFlags)).Result
            Return CInt(oAnswer.uploadExReturn)
        Catch ex As Exception
            mdTools.ShowError(ex, _T("Fehler beim Hochladen des Dokuments"), True)
            Return -1
        End Try
    End Function

    ''' <summary> Die hochgeladenen Dokumente im Zeitraum, auf Wunsch nur die eines Empfängers und gefiltert nach Betreff und Dokumentname (reguläre Ausdrücke). </summary>
    Public Function GetSentDocumentList(ByVal DataBlock As clDataBlock, ByVal riRecipient As clRowIdentifier, ByVal dFrom As Date, ByVal dTo As Date,
                                        ByVal strSubjectFilter As String, ByVal strDocNameFilter As String) As telviRio.Archiv.ArchiveDocumentInfo()
        Dim oClient = CreateArchivClient()
        Dim strRecipient As String = If(riRecipient Is Nothing, Nothing, GetInboxRecipient(riRecipient))
        Dim oAnswer = Threading.Tasks.Task.Run(Function() oClient.getUploadedDocumentListAsync(GetSoapUser(), Nothing, Settings.DBProps.PWD.Value, dFrom, dTo,
                                                                                                strRecipient, strSubjectFilter, strDocNameFilter)).Result
        Return If(oAnswer.getUploadedDocumentListReturn, {})
    End Function

    ''' <summary> Entfernt das Dokument nDocumentID aus dem Postfach des Empfängers. Gibt True zurück, wenn das Portal den Auftrag ohne Fehler angenommen hat. </summary>
    Public Function DeleteDocument(ByVal DataBlock As clDataBlock, ByVal riRecipient As clRowIdentifier, ByVal nDocumentID As Long) As Boolean
        Dim oClient = CreateArchivClient()
        Threading.Tasks.Task.Run(Function() oClient.deleteDocumentAsync(GetSoapUser(), Nothing, Settings.DBProps.PWD.Value, nDocumentID, GetInboxRecipient(riRecipient))).Wait()
        Return True
    End Function

    ''' <summary> Meldet ein archiviertes Ereignis mit seinem Dokument an das Portal-Postfach des Empfängers, sichtbar ab dDelivery. </summary>
    Public Sub SubmitEventToInbox(ByVal riEvent As clRowIdentifier, ByVal strDocumentName As String, ByVal riRecipient As clRowIdentifier, ByVal strDescription As String,
                                  ByVal dDelivery As Date, ByVal strMailSubject As String, ByVal strMailBody As String, ByVal strSMSText As String)
        Dim oBody As New JObject(New JProperty("table", riEvent.TableID), New JProperty("key", riEvent.Key), New JProperty("owner", riEvent.Owner),
                                 New JProperty("document", strDocumentName), New JProperty("recipient", GetInboxRecipient(riRecipient)),
                                 New JProperty("description", strDescription), New JProperty("delivery", dDelivery),
                                 New JProperty("email_subject", strMailSubject), New JProperty("email_body", strMailBody), New JProperty("sms_text", strSMSText))
        ExecuteMwApiMethod("action/submit_event_to_inbox", Encoding.UTF8.GetBytes(oBody.ToString()), "application/json")
    End Sub

    ''' <summary> Prüft die Anmeldung eines API-Benutzers der Middleware und gibt die Antwort des Servers oder den Fehler zurück. </summary>
    Public Function CheckAPIUserLogin(ByVal strClientId As String, ByVal strClientSecret As String) As String
        Try
            Dim request = CreateHttpWebRequest($"{GetMWServerAddress()}/eAgenturMW/api/login")
            request.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(strClientId & ":" & strClientSecret)))
            Using oResponse = request.GetResponse()
                Return clInetTransfer.ReadResponse(oResponse)
            End Using
        Catch ex As System.Net.WebException
            Return ex.Message & vbNewLine & clInetTransfer.ReadResponse(ex.Response)
        End Try
    End Function

    ''' <summary> Lässt den Java-Code auf dem Webserver übersetzen; ein Übersetzungsfehler kommt als Ausnahme mit der Meldung des Servers. </summary>
    Public Sub CheckJavaCodeOnWebserver(ByVal strCode As String)
        ExecuteMwApiMethod("action/check_java_code", Encoding.UTF8.GetBytes(New JObject(New JProperty("code", strCode)).ToString()), "application/json")
    End Sub

End Module
