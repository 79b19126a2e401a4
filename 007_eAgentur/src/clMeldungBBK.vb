' Implements an HTTP file-transfer client for the BBK server for one transmission type and one
' issuer. The constructor picks the host and loads the account's credentials, and a shared cookie
' container holds the login session for every later request. GetList, FileUpload and Download each
' call RetryLogin first, which checks the session cookie and logs in again through
' InitializeSession and the login form POST when needed. Downloaded files go either into a local
' inbox folder or into archive storage as new file records. DownloadBestaetigen then confirms, on
' the server, those entries that exist locally.
Option Explicit On
Option Strict On

Imports System.Net
Imports System.Xml
Imports System.IO
Imports System.Web
Imports mimevel.common.Exceptions


''' <summary>
''' Klasse für die Kommunikation mit dem BBK über FileTransfer
''' </summary>
Public Class clMeldungBBK

    ''' <summary>
    ''' Worked out once when the object is created, from the export path setting plus the fixed
    ''' subfolders Inbox\Bbk_invv\. It is only created on disk when GetBbkInboxPath calls CheckPath.
    ''' </summary>
    Private mstrInboxPath As String = mdTools.FixPath(mdGlobals.Settings.DBProps.ExportPath.FixedPathValue & "Inbox\" & "Bbk_invv\")
    Private mnType As clFileTransmission.enTransmissionType = 0
    Private mstrUser As String = Nothing
    Private mstrPassword As String = Nothing
    ''' <summary>
    ''' Set to True only by a successful login redirect, and cleared by UpdateSessionActive once the
    ''' session cookie is gone or expired.
    ''' </summary>
    Private mbSessionActive As Boolean = False
    Private mstrCookieHeader As String
    Private ReadOnly mstrROOT_URL As String = ""
    Private ReadOnly mstrLOGIN_URL As String = ""
    Private ReadOnly mstrLOGOUT_URL As String = ""
    Private Const mEOL As String = vbCrLf
    Private Const mBOUNDARY_SHORT As String = "-----------------------------120942749732329"
    Private Const mBOUNDARY_LONG As String = "-------------------------------120942749732329"
    Private Const mBOUNDARY_EOF As String = "-------------------------------120942749732329--"
    ''' <summary>
    ''' Shared by every request of this instance, so the cookies set during login are what
    ''' authenticate the later list, upload, download and confirm calls.
    ''' </summary>
    Private moCookies As New CookieContainer()

    ''' <summary>
    ''' Runs the cookie check before returning the flag, so an expired session reads as inactive
    ''' even if the last login succeeded.
    ''' </summary>
    Private Function GetSessionActive() As Boolean
        UpdateSessionActive()
        Return mbSessionActive
    End Function

    Public Function GetBbkInboxPath() As String

        ' The second argument to CheckPath is passed as True on every call, so the inbox is
        ' checked each time a path into it is needed.
        mdTools.CheckPath(mstrInboxPath, True)
        Return mstrInboxPath
    End Function

    ''' <summary>
    ''' Returns Nothing when the server-supplied name resolves outside the inbox folder or to the
    ''' folder itself. For example, "..\x.txt" resolves above the inbox and an empty name resolves
    ''' to the inbox itself, so both are rejected.
    ''' </summary>
    Private Function GetInboxFilePath(ByVal strFileName As String) As String

        Dim strInbox As String = GetBbkInboxPath()
        ' The base path gets a trailing separator so that a sibling folder such as "Bbk_invv2"
        ' cannot pass the StartsWith prefix test.
        Dim strBase As String = Path.GetFullPath(strInbox)
        If Not strBase.EndsWith(Path.DirectorySeparatorChar) Then strBase &= Path.DirectorySeparatorChar
        Dim strFull As String = Path.GetFullPath(strInbox & strFileName)
        ' The comparison ignores case because the full paths come from GetFullPath and are only
        ' compared as file-system paths.
        If Not strFull.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) OrElse strFull.Length = strBase.Length Then
            Return Nothing
        End If
        ' The unresolved inbox-plus-name form is returned, not the normalised full path that was
        ' only used for the check.
        Return strInbox & strFileName
    End Function

    ''' <summary>
    ''' Type selects the upload code in FileUpload and the file filter in Download. riIssuer selects
    ''' which stored account configuration is used.
    ''' </summary>
    Public Sub New(Type As clFileTransmission.enTransmissionType, riIssuer As clRowIdentifier)

        mnType = Type
        ' When the BBK_TESTSYSTEM debug flag is set, all three URLs use the "-t" host variant, so
        ' root, login and logout always point at the same system.
        mstrROOT_URL = "https://extranet" & If(mdTools.IsDebugFlagTrue("BBK_TESTSYSTEM", False), "-t", "") & ".bundesbank.de/FT"
        mstrLOGIN_URL = "https://extranet" & If(mdTools.IsDebugFlagTrue("BBK_TESTSYSTEM", False), "-t", "") & ".bundesbank.de/pkmslogin.form"
        mstrLOGOUT_URL = "https://extranet" & If(mdTools.IsDebugFlagTrue("BBK_TESTSYSTEM", False), "-t", "") & ".bundesbank.de/pkmslogout"

        ' The credentials are kept as read from the configuration. Whether the user name and
        ' password are usable is only tested here and again in UserAuthentification.
        Dim oConfig = clBbkAccountConfiguration.GetConfiguration(Type, riIssuer)
        mstrUser = oConfig.Bbk_AccountID
        mstrPassword = oConfig.Bbk_Passwort
        ' On missing credentials an error is only shown. The object is still created and the
        ' fields keep whatever the configuration returned.
        If String.IsNullOrEmpty(mstrUser) OrElse String.IsNullOrEmpty(mstrPassword) Then
            mdTools.ShowError(_T("Es wurde kein Benutzer oder Passwort angegeben!"))
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Listet alle zum aktuellen Konto gehörenden Dokumente auf
    ''' </summary>
    ''' <param name="strDirKind">Verzeichnis, UP: Upload DOWN: Download DEL: Deleteverzeichnis</param>
    ''' <param name="strStartEndNode">wird verwendet, um die einzelnen Knoten zu unterscheiden (&lt;auftrag&gt;,&lt;fehler&gt;,&lt;config&gt; etc.)</param>
    Public Function GetList(ByVal strDirKind As String, Optional ByVal strStartEndNode As String = "auftrag") As List(Of Dictionary(Of String, String))

        ' On a non-OK response this empty list is returned, while a failed login returns Nothing
        ' instead.
        Dim res As New List(Of Dictionary(Of String, String))
        If Not RetryLogin() Then Return Nothing

        Try
            ' strDirKind goes into the query string as it is, for example "DOWN" or "DEL" as used
            ' by Download and DownloadBestaetigen.
            Dim request As HttpWebRequest = mdEService.CreateHttpWebRequest(mstrROOT_URL & "/Dir?ftclient=application&dirKind=" & strDirKind)
            request.Method = "GET"
            request.ContentType = "APPLICATION/OCTET-STREAM"
            request.CookieContainer = moCookies

            Using response As HttpWebResponse = TryCast(request.GetResponse(), HttpWebResponse)

                ' HttpWebRequest throws a WebException for error status codes, so this branch only
                ' handles other non-OK codes or a response of another type.
                If response Is Nothing OrElse response.StatusCode <> HttpStatusCode.OK Then
                    mdTools.ShowError(_T("Es ist ein Fehler aufgetreten!" &
                                          If(response IsNot Nothing, vbNewLine & "Fehlercode: " & response.StatusCode, "")))
                    Return res
                End If

                Dim xset As XmlReaderSettings = New XmlReaderSettings
                ' DTD processing is prohibited, so a response carrying a document type definition
                ' fails in the reader instead of being expanded.
                xset.DtdProcessing = DtdProcessing.Prohibit

                Using oReader As XmlReader = XmlReader.Create(response.GetResponseStream(), xset)
                    While oReader.Read()
                        Select Case oReader.NodeType
                            Case XmlNodeType.Element
                                ' Each start tag named strStartEndNode, "auftrag" by default,
                                ' becomes one dictionary in the result, in document order.
                                If oReader.Name = strStartEndNode AndAlso oReader.IsStartElement Then
                                    res.Add(StoreFileInfosToDictionary(oReader, strDirKind, strStartEndNode))
                                End If

                        End Select
                    End While
                End Using
            End Using
        Catch ex As WebException
            ' Both branches wrap only the message in a MimevelException, so callers see a single
            ' exception type whatever the network or parsing error was.
            Throw New MimevelException(ex.Message)
        Catch ex As Exception
            Throw New MimevelException(ex.Message)

        End Try
        Return res

    End Function

    ''' <summary>
    ''' Flattens one strStartEndNode element into element-name to text pairs by reading a subtree,
    ''' so the outer reader continues after this element. Child elements are not nested in the
    ''' result: each element that directly holds text adds one entry.
    ''' </summary>
    Private Function StoreFileInfosToDictionary(ByVal oXmlReader As XmlReader, ByVal strDirKind As String, ByVal strStartEndNode As String) As Dictionary(Of String, String)

        Dim dictResult As New Dictionary(Of String, String)

        ' ReadSubtree confines reading to the current element, so this loop cannot consume sibling
        ' entries of the outer list.
        Dim subTreeReader As XmlReader = oXmlReader.ReadSubtree
        Dim curKey As String = ""

        While subTreeReader.Read()

            ' The sender block is dropped for DIR and DIRHISTORY lists and the empfaenger block
            ' for DOWN and DEL lists. After Skip, the checks below act on the node that follows
            ' the skipped block.
            Select Case strDirKind

                Case "DIRHISTORY", "DIR"
                    If subTreeReader.Name = "sender" Then subTreeReader.Skip()
                Case "DOWN"
                    If subTreeReader.Name = "empfaenger" Then subTreeReader.Skip()
                Case "DEL"
                    If subTreeReader.Name = "empfaenger" Then subTreeReader.Skip()

            End Select

            ' Only the latest start tag is remembered as the key, so for nested elements the
            ' innermost name holding the text becomes the key.
            If subTreeReader.IsStartElement Then
                If subTreeReader.Name = strStartEndNode Then
                    Continue While 'Empty start element merken um bei Endelement aussteigen zu können
                Else
                    curKey = subTreeReader.Name
                End If
            Else
                ' A text node is stored only when a key is pending, and the key is then cleared,
                ' so whitespace or text after a closing tag is never saved under an earlier name.
                If subTreeReader.NodeType = XmlNodeType.Text AndAlso String.IsNullOrEmpty(curKey) = False Then
                    Dim i As Integer = 2
                    ' Duplicates get suffixes that build up: a second "nr" is stored as
                    ' "nr_KeyVersion2", and a third as "nr_KeyVersion2_KeyVersion3", because
                    ' curKey is extended rather than rebuilt.
                    While dictResult.ContainsKey(curKey)
                        curKey += "_KeyVersion" & i.ToString()
                        i += 1
                    End While
                    dictResult.Add(curKey, subTreeReader.Value)
                    curKey = ""
                ElseIf subTreeReader.NodeType = XmlNodeType.EndElement Then
                    If subTreeReader.Name <> strStartEndNode Then
                        Continue While
                    End If
                    ' Only the closing tag of strStartEndNode ends the loop. Closing tags of child
                    ' elements are passed over.
                    Exit While
                End If

            End If
            ' Moves onto the current element's first attribute when it has one, and the next Read
            ' continues from there.
            subTreeReader.MoveToNextAttribute()

        End While

        Return dictResult

    End Function


    ''' <summary>
    ''' Anmeldung beim BBK Server
    ''' </summary>
    Public Function UserAuthentification() As Boolean

        ' Only Nothing is rejected here. Empty strings pass on to the login request.
        If mstrPassword Is Nothing OrElse mstrUser Is Nothing Then
            Return False
        End If

        ' With a live session cookie, no request is sent and an info message is shown.
        If GetSessionActive() Then
            mdTools.ShowInfo(_T("Die Anmeldung war bereits erfolgreich."))
            Return True
        End If

        ' Used both as the shown error text and as the message passed to InitializeSession when
        ' the session request fails.
        Dim strFehlerMeldung As String = "Server nicht erreichbar - Anmeldung fehlgeschlagen!" & vbNewLine & vbNewLine &
            "Für den Zugang wird ein Account für die Bundesbank Extranet Plattform benötigt. Dieser kann unter folgendem Link erstellt werden: " & vbNewLine &
            "https://extranet.bundesbank.de/bsvpub/"

        Try
            ' Requests the root page first with the shared cookie container, so that any cookies
            ' it sets are sent with the login POST.
            If Not InitializeSession(strFehlerMeldung) Then
                Return False
            End If

            ' Redirects are turned off for this request, so the status here tells the outcome: 200
            ' means the login page came back, and a redirect means the credentials were accepted.
            Using response As HttpWebResponse = TryCast(GetAuthRequest().GetResponse(), HttpWebResponse)
                Using reader As StreamReader = New StreamReader(response.GetResponseStream)
                    Select Case response.StatusCode
                        ' A 200 reply is read as a failed login. Its body is checked only to tell
                        ' a locked account apart from wrong input.
                        Case HttpStatusCode.OK
                            Dim strResponse As String = clInetTransfer.ReadResponse(response)
                            If strResponse.Contains("Account temporarily locked out") Then
                                mdTools.ShowHint(mdForm.GetRunningMainForm(), _T("Nach 3 erfolglosen Loginversuchen wird der Account für einen definierten Zeitraum gesperrt. Bitte einen Freischaltcode anfordern."), _T("Nach 3 erfolglosen Loginversuchen wird der Account für einen definierten Zeitraum gesperrt. Bitte einen Freischaltcode anfordern."))
                            Else
                                mdTools.ShowHint(mdForm.GetRunningMainForm(),
                                                 _T("Anmeldung fehlgeschlagen.", Nothing),
                                                 _T("Bitte verifizieren Sie Ihre Eingaben."))
                            End If

                            mbSessionActive = False
                            Return False

                        Case HttpStatusCode.Redirect
                            ' A redirect counts as a login only if Set-Cookie mentions PD-ID or
                            ' PD_STATEFUL_. Otherwise the session stays inactive.
                            If Not response.GetResponseHeader("Set-Cookie").Contains("PD-ID") AndAlso
                               Not response.GetResponseHeader("Set-Cookie").Contains("PD_STATEFUL_") Then
                                mbSessionActive = False
                                Return False
                            End If
                            Dim strMethod As String = ""
                            Try
                                ' Frame 0 is this method and frame 1 its caller, usually
                                ' RetryLogin. Frame 2 is then GetList, FileUpload or Download, and
                                ' for those the success message is suppressed.
                                strMethod = New StackTrace().GetFrame(2).GetMethod.Name
                            Catch
                                strMethod = "somethingelse"
                            End Try
                            'Info nur außerhalb der Stapelverarbeitung anzeigen
                            If {"GetList", "FileUpload", "Download"}.Contains(strMethod) = False Then
                                mdTools.ShowInfo(_T("Die Anmeldung war erfolgreich."))
                            End If
                            mbSessionActive = True
                            Return True

                        Case Else
                            ' For other status codes the user chooses: Retry runs the whole login
                            ' again recursively, including the session request, and Cancel gives
                            ' up.
                            Dim dlgResult = MessageBox.Show(_T(strFehlerMeldung & vbNewLine & vbNewLine & "Fehlercode: " & response.StatusCode), "Fehler", MessageBoxButtons.RetryCancel)
                            If dlgResult = DialogResult.Retry Then
                                Return UserAuthentification()
                            Else
                                mbSessionActive = False
                                Return False
                            End If

                    End Select
                End Using
            End Using
        Catch ex As Exception
            ' Any exception, including the WebException that GetResponse throws for error codes,
            ' ends here as a generic failure with the session marked inactive.
            mdTools.ShowError(_T(strFehlerMeldung))
            mbSessionActive = False
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends a GET to the root URL with the shared cookies. It returns False and shows an error
    ''' when the status is not OK or the request throws, and True otherwise.
    ''' </summary>
    Private Function InitializeSession(ByVal strFehlerbeiAuth As String) As Boolean

        Dim originalRequest As HttpWebRequest = mdEService.CreateHttpWebRequest(mstrROOT_URL)

        Try
            originalRequest.CookieContainer = moCookies
            Using response As HttpWebResponse = TryCast(originalRequest.GetResponse(), HttpWebResponse)
                Using reader As StreamReader = New StreamReader(response.GetResponseStream)
                    ' The body is not read. Only the status and the cookies that end up in
                    ' moCookies matter.
                    If response.StatusCode <> HttpStatusCode.OK Then
                        mdTools.ShowError(_TF("Es ist ein Fehler bei der Abfrage der Cookies aufgetreten!" & vbNewLine & "Fehlercode: {0}", response.StatusCode))
                        Return False
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' The exception and the caller's text are both passed to ShowError.
            mbSessionActive = False
            mdTools.ShowError(ex, _T(strFehlerbeiAuth), True)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds the login POST and writes its form body. It returns Nothing after showing an error if
    ''' writing the body fails.
    ''' </summary>
    Private Function GetAuthRequest() As HttpWebRequest

        ' Both values are URL-encoded as UTF-8 first, so the ASCII encoding below only ever sees
        ' ASCII characters and the byte count matches ContentLength.
        Dim authRequestPayload As String = "username=" & HttpUtility.UrlEncode(mstrUser, System.Text.Encoding.UTF8) &
                "&password=" & HttpUtility.UrlEncode(mstrPassword, System.Text.Encoding.UTF8) & "&login-form-type=pwd"
        Dim contentPayload As Byte() = System.Text.Encoding.ASCII.GetBytes(authRequestPayload)
        Dim authRequest As HttpWebRequest = mdEService.CreateHttpWebRequest(mstrLOGIN_URL)
        authRequest.Method = "POST"
        authRequest.ContentType = "application/x-www-form-urlencoded"
        authRequest.ContentLength = contentPayload.Length
        authRequest.CookieContainer = moCookies
        ' Turning off automatic redirects keeps the login redirect and its Set-Cookie header
        ' visible to UserAuthentification.
        authRequest.AllowAutoRedirect = False

        Try
            Using requestStream As Stream = authRequest.GetRequestStream()
                requestStream.Write(contentPayload, 0, contentPayload.Length)
                requestStream.Flush()
            End Using
            Return authRequest
        Catch ex As Exception
            mbSessionActive = False
            mdTools.ShowError(ex.Message)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Only ever clears the flag: a present, unexpired PD-S-SESSION-ID cookie leaves it unchanged,
    ''' so only a login can set it to True.
    ''' </summary>
    Private Sub UpdateSessionActive()

        'Cookie expired???
        Dim loginCookie As Cookie = moCookies.GetCookies(New Uri(mstrROOT_URL)).Item("PD-S-SESSION-ID")
        ' A missing cookie counts the same as an expired one.
        If loginCookie Is Nothing OrElse loginCookie.Expired Then
            mbSessionActive = False
        End If

    End Sub
    ''' <summary>
    ''' Anmeldung wiederholen, wenn der User nicht signiert/angemeldet ist
    ''' </summary>
    ''' <returns>Session Aktiv True/False</returns>
    Private Function RetryLogin() As Boolean

        'Retry login if the user is not logged in
        If Not GetSessionActive() Then
            ' Stores the login result, so later calls see the outcome without logging in again.
            mbSessionActive = UserAuthentification()
        End If
        Return mbSessionActive
    End Function

    ''' <summary>
    ''' Startet eine Dateiübertragung
    ''' </summary>
    ''' <param name="strFilePath">Pfad zur hochzuladenden Datei</param>
    ''' <param name="strError">Fehlermeldung</param>
    ''' <returns>Übertragung erfolgreich oder nicht</returns>
    Public Function FileUpload(strFilePath As String, ByRef strError As String, Optional oFile As clFile = Nothing) As Boolean

        'Retry login if the user is not logged in
        If Not RetryLogin() Then Return False

        Try
            ' The file is checked before any request is built, so a missing file never reaches the
            ' server.
            If Not mdTools.FileExist(strFilePath) Then
                mdTools.ShowError(_T("Die Datei konnte nicht gefunden werden!"))
                Return False
            End If

            Dim strFtpoaType As String
            ' Maps the transmission type to the FTPOA form value. A type without a mapping throws,
            ' and that exception is then wrapped again by the generic catch below.
            Select Case mnType

                Case clFileTransmission.enTransmissionType.enBbkInvv
                    strFtpoaType = "BSMIV"

                Case clFileTransmission.enTransmissionType.enBbKAWS
                    strFtpoaType = "DIRUP"

                Case clFileTransmission.enTransmissionType.enBbkAWZEL
                    strFtpoaType = "ZBUVX"

                Case clFileTransmission.enTransmissionType.enBbkAUSWI
                    strFtpoaType = "AUSWN"

                Case Else
                    'Failed to implement for new Type
                    Throw New MimevelException("unknown type " & mnType.ToString())

            End Select

            ' Building the request already sends the whole multipart body, so only the response is
            ' read here.
            Dim uploadRequest As HttpWebRequest = GetUploadRequest(strFilePath, strFtpoaType, oFile)
            If uploadRequest Is Nothing Then Return False

            Dim strContent As String
            strContent = ""
            Using response As HttpWebResponse = TryCast(uploadRequest.GetResponse(), HttpWebResponse)
                ' Error codes raise a WebException instead and are handled in the first catch.
                If response.StatusCode <> HttpStatusCode.OK Then
                    mdTools.ShowError(_TF("Es ist ein Fehler aufgetreten!" & vbNewLine & "Fehlercode: {0}", response.StatusCode))
                    Return False
                End If

                Using reader As New StreamReader(response.GetResponseStream)
                    strContent = reader.ReadToEnd
                End Using
            End Using

            'Erfolgreich
            If Not String.IsNullOrEmpty(strContent) AndAlso Not strContent.ContainsCI("error") AndAlso Not strContent.ContainsCI("fehler") AndAlso Not strContent.ContainsCI("exception") Then
                ' Success is judged from the body alone: it must be non-empty and contain none of
                ' "error", "fehler" or "exception", as checked by ContainsCI. Anything else is
                ' treated as a failed delivery.
                Return True
            End If

            'Fehler bei Anlieferung
            strContent = strContent.Trim()
            ' A body that looks like XML is parsed, and a message element under its root becomes
            ' the error text, with a request to retry.
            If strContent.StartsWith("<"c) AndAlso strContent.EndsWith(">"c) Then 'Xml
                Dim message As System.Xml.Linq.XElement = System.Xml.Linq.XDocument.Parse(strContent).Root.Element("message")
                If Not message Is Nothing Then strError = message.Value & vbCr & _T("Bitte versuchen Sie den Transfer erneut.")
            End If

            ' Without a parsed message, strError falls back to the whole trimmed body, unless the
            ' caller already passed in a non-empty value.
            If mdTools.IsEmpty(strError) Then strError = strContent

            mdLogger.LogError("clMeldungBbkAPI", strContent)

            Return False
        Catch ex1 As WebException
            Dim strError2 As String = ""
            ' The server's error body is read from the exception's response, logged together with
            ' the exception message, and put into the thrown exception.
            strError2 = clInetTransfer.ReadResponse(ex1.Response)
            mdLogger.LogError("clMeldungBbkAPI", ex1.Message & mEOL & strError2)
            Throw New MimevelException(_T(strError2) & ex1.Message)

        Catch ex2 As Exception
            Throw New MimevelException(ex2.Message)

        End Try

    End Function

    ''' <summary>
    ''' Builds the multipart upload POST and writes the body to the request stream before returning.
    ''' The file text is read either from disk or from archive storage, depending on the default
    ''' storage.
    ''' </summary>
    Private Function GetUploadRequest(strCurFilePath As String, strFtpoaType As String, Optional oFile As clFile = Nothing) As HttpWebRequest

        Dim uploadRequest As HttpWebRequest = mdEService.CreateHttpWebRequest(mstrROOT_URL & "/Upload")
        uploadRequest.Method = "POST"
        uploadRequest.AllowWriteStreamBuffering = True
        uploadRequest.CookieContainer = moCookies
        uploadRequest.ContentType = "multipart/form-data;boundary=-----------------------------120942749732329"

        Dim strFileText As String
        Dim strFileName As String
        ' The server-side file name comes from the file record's Designation when a clFile is
        ' given, and from the path otherwise.
        If oFile IsNot Nothing Then
            strFileName = oFile.Designation
        Else
            strFileName = clArchiveStoragePath.GetFileName(strCurFilePath)
        End If

        'Read File
        If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
            strFileText = System.IO.File.ReadAllText(strCurFilePath)
        Else
            Using sr As New System.IO.StreamReader(clArchiveStorage.OpenArchiveFileStreamForReading(strCurFilePath, True))
                strFileText = sr.ReadToEnd()
            End Using
        End If

        'define mime package
        Dim mimeData As New clMimeData()
        ' The form carries the fields ftclient=application and FTPOA=type code, followed by the
        ' file part named "upload".
        mimeData.AddPart("ftclient", "application")
        mimeData.AddPart("FTPOA", strFtpoaType)
        Dim filePart As New clMimeData.MimePart
        filePart.Header = "Content-Disposition: form-data; name=""upload""; filename=""" & strFileName & """" & vbCrLf & "Content-Type: application/octet-stream"
        ' The text is re-encoded with code page 28591 before sending, so the bytes sent can differ
        ' from the file's bytes on disk.
        filePart.Data = System.Text.Encoding.GetEncoding(28591).GetBytes(strFileText)
        mimeData.Parts.Add(filePart)
        uploadRequest.ContentType = mimeData.GetContentType
        Using reqStream = uploadRequest.GetRequestStream()
            Dim mimeBytes As Byte() = mimeData.GetMimeData()
            reqStream.Write(mimeBytes, 0, mimeBytes.Length)
        End Using
        Return uploadRequest

    End Function

    ''' <summary>
    ''' Verarbeitet eine Anfrage zum Download einer Datei
    ''' </summary>
    Public Function Download(oDataBlock As clDataBlock, Optional bConfirmDownload As Boolean = False) As List(Of String)

        ' Returns the paths or file keys of the files stored during this call. An empty list means
        ' nothing was stored.
        Dim curNewFiles As New List(Of String) From {}
        If Not RetryLogin() Then Return curNewFiles

        Dim bFilteredFiles As Boolean = False
        ' The DOWN list is read with "auftrag" as entry element. Each entry must carry "dateiname"
        ' and "nr", because the lookups below use both keys directly.
        Dim lstAvailable As List(Of Dictionary(Of String, String)) = GetList("DOWN", "auftrag")
        If lstAvailable.Count > 0 Then
            For Each dictEntry In lstAvailable
                ' Only for the enBbkInvv type can an entry pass this check, by having "invv" in
                ' its file name. For every other type the method stops with the no-documents
                ' message.
                If mnType = clFileTransmission.enTransmissionType.enBbkInvv AndAlso
                   dictEntry("dateiname").Contains("invv") Then
                    bFilteredFiles = True
                    Exit For
                End If
            Next
        End If
        If Not bFilteredFiles Then
            mdTools.ShowInfo(_T("Es warten keine Dokumente auf Abholung."))
            Return curNewFiles
        End If

        ' Starts at the number of entries and is lowered for each stored file. Example: 5 entries,
        ' 2 skipped, 3 stored leaves 2, and the summary then shows 5-2 = 3 of 5-2 = 3, with 2
        ' skipped.
        Dim intAnzahlErfolgreich = lstAvailable.Count
        Dim intAnzahlUebersprungen As Integer = 0
        For Each dictEntry In lstAvailable

            'Überprüfen, ob die downloadbare Datei für dieses Modul ist
            If mnType = clFileTransmission.enTransmissionType.enBbkInvv AndAlso
               Not dictEntry("dateiname").Contains("invv") Then
                ' Entries of other modules are counted as skipped and are not downloaded.
                intAnzahlUebersprungen += 1
                Continue For
            End If

            ' Each file is fetched by its "nr" value in a separate GET over the shared session
            ' cookies.
            Dim request As HttpWebRequest = mdEService.CreateHttpWebRequest(mstrROOT_URL & "/Download?ftclient=application&nr=" & dictEntry("nr"))
            request.Method = "GET"
            request.CookieContainer = moCookies

            'i. File downloaden
            Using response As HttpWebResponse = TryCast(request.GetResponse(), HttpWebResponse)
                ' A non-OK reply drops this entry silently. It is counted neither as stored nor as
                ' skipped.
                If response.StatusCode <> HttpStatusCode.OK Then
                    Continue For
                End If

                Using responseStream As Stream = response.GetResponseStream()
                    If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                        ' The server's file name is checked against the inbox folder first, and a
                        ' name that leaves it is skipped.
                        Dim strFinalPath = Me.GetInboxFilePath(dictEntry("dateiname"))
                        If strFinalPath Is Nothing Then
                            Continue For
                        End If
                        Using fs As FileStream = File.Create(strFinalPath)
                            responseStream.CopyTo(fs)
                            ' The file is counted as soon as it exists after the copy, and its
                            ' export-path form is what the caller receives.
                            If File.Exists(strFinalPath) Then
                                intAnzahlErfolgreich -= 1
                                curNewFiles.Add(mdTools.MakeExportPath(strFinalPath))
                            End If
                        End Using

                    Else
                        ' In archive storage, files are matched by Designation, using the name
                        ' without extension and a Like comparison.
                        Dim strFileName = IO.Path.GetFileNameWithoutExtension(dictEntry("dateiname"))
                        Dim oSQL_File As New clSQLQueryNew(xtbl.FI.Table)
                        oSQL_File.Where.AddSimplePart(xtbl.FI.Designation, strFileName, enClause_Operator.Clause_Like)
                        Dim drFile = oSQL_File.GetFirstRowData(oDataBlock)
                        ' Only a file with no matching record is stored, so files already in the
                        ' archive are neither overwritten nor counted.
                        If drFile Is Nothing Then
                            'Create new file

                            Dim oFile As clFile = New clFile(oDataBlock, oDataBlock.GetNewRowWithAutocounter(xtbl.FI.Table, Nothing))
                            oFile.Designation = strFileName
                            oFile.File = mdTools.MakeArchivePath(clArchiveStorage.FormatFinalStorageFileName(oFile.Identifier, "", System.IO.Path.GetExtension(dictEntry("dateiname"))))
                            oFile.FileType = System.IO.Path.GetExtension(dictEntry("dateiname"))

                            Using streamOut As System.IO.Stream = clArchiveStorage.OpenArchiveFileStreamForWriting(oFile.File, True)
                                responseStream.CopyTo(streamOut)
                                clArchiveStorage.Commit(streamOut, oFile.File, True)
                            End Using

                            ' Here the new record's Key is returned, not a path. The record is
                            ' saved only after its content has been written and committed.
                            intAnzahlErfolgreich -= 1
                            curNewFiles.Add(oFile.Key)
                            oFile.Save()
                        End If

                    End If
                End Using
            End Using

        Next
        ' The first number is the count of files stored and the second the count of entries that
        ' were not skipped, as in the example above.
        mdTools.ShowInfo(_TF("Erfolgreiche Downloads: {0} von {1} | übersprungene/modulfremde Dateien: {2}",
                             (lstAvailable.Count - intAnzahlErfolgreich).ToString, mdTypes.MakeText(lstAvailable.Count - intAnzahlUebersprungen), intAnzahlUebersprungen))
        ' The user is asked every time, whatever bConfirmDownload says, and a Yes confirms the
        ' server's DEL list.
        If MessageBox.Show(_T("Sollen die zum Download bereitgestellten Dateien bestätigt werden?"), "", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            DownloadBestaetigen(oDataBlock)
        End If
        Return curNewFiles

    End Function

    ''' <summary>
    ''' Confirms server entries whose files are present locally, so entries that were never stored
    ''' stay pending on the server.
    ''' </summary>
    Private Sub DownloadBestaetigen(oDataBlock As clDataBlock)
        ' A separate DEL listing is used, so which entries get confirmed depends on the server's
        ' list at this moment, not on the files just downloaded.
        Dim lstAvailable As List(Of Dictionary(Of String, String)) = Me.GetList("DEL", "auftrag")
        If (lstAvailable.Count = 0) Then
            mdTools.ShowInfo(_T("Es warten keine Aufträge auf Bestätigung."))
            Return
        End If
        For Each dictEntry In lstAvailable
            ' The local check matches the storage mode that Download used: an inbox file that
            ' exists, or a file record with a matching Designation.
            If clArchiveStorage.DefaultStorage.IsRealFilesystem Then
                Dim strInboxFile As String = GetInboxFilePath(dictEntry("dateiname"))
                If strInboxFile Is Nothing OrElse Not File.Exists(strInboxFile) Then
                    Continue For
                End If
            Else
                Dim strFileName = IO.Path.GetFileNameWithoutExtension(dictEntry("dateiname"))
                Dim oSQL_File As New clSQLQueryNew(xtbl.FI.Table)
                oSQL_File.Where.AddSimplePart(xtbl.FI.Designation, strFileName, enClause_Operator.Clause_Like)
                Dim drFile = oSQL_File.GetFirstRowData(oDataBlock)
                If drFile Is Nothing Then
                    Continue For
                End If
            End If

            ' Each confirmation is a GET carrying the entry's "nr" as confirmcheck.
            Dim request As HttpWebRequest = mdEService.CreateHttpWebRequest(mstrROOT_URL & "/Confirm?dirKind=DEL&ftclient=application&confirmcheck=" & dictEntry("nr"))
            request.Method = "GET"
            request.CookieContainer = moCookies
            ' The response is disposed without being read. A failed confirmation shows up only as
            ' a WebException raised by GetResponse.
            Using response As HttpWebResponse = TryCast(request.GetResponse(), HttpWebResponse)
            End Using
        Next

    End Sub

End Class
