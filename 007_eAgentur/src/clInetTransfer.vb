' Sends HTTP requests and hands back the answer as text, as bytes or as an open stream, and
' reports German status text to an optional IProgress sink. The instance path runs PostForm2 →
' GetStream → SendRequest, which writes the body in pieces, and then → DownloadResponse; GetStream
' retries and follows one redirect on the way. The outcome lands in the shared fields
' m_ByteResponseBody, m_strContent and m_HTMLError, so read ReponseBody and HTMLError only after
' PostForm2 returns. PostForm, GetPage, DownloadPage and ReadResponse are shared single-request
' helpers that touch no instance state, and StripHtmlError turns server error pages into user
' messages. Option Compare Text makes the Like, InStr and = string tests in this file
' case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Net
Imports ICSharpCode.SharpZipLib
Imports System.Text
Imports System.Web
Imports mimevel.common.Exceptions

Public Class clInetTransfer

    ''' <summary>
    ''' Holds the decoded text body that DownloadResponse reads when the answer names a charset.
    ''' PostForm2 scans it for error text, and the failure paths reset it to "".
    ''' </summary>
    Private m_strContent As String
    ''' <summary>
    ''' User-facing error text. GetStream and PostForm2 report failure only through this field, so
    ''' an empty value after PostForm2 means no error was detected.
    ''' </summary>
    Private m_HTMLError As String
    ''' <summary>
    ''' Raw response bytes, filled by PostForm2 from the download stream.
    ''' </summary>
    Private m_ByteResponseBody() As Byte
    ''' <summary>
    ''' May be Nothing. Every use below checks for that before it reports status or reads
    ''' CancellationPending.
    ''' </summary>
    Private m_SyncSystem As IProgress
    Const clNavOptions As Short = 14
    Const m_TimerInterval As Short = 250
    ''' <summary>
    ''' StripHtmlError matches these title patterns with Like against the first 500 characters of a
    ''' page. Each * matches any run of characters, and Option Compare Text makes the match ignore
    ''' case.
    ''' </summary>
    Const WebServerMaintenancePattern As String = "*<html>*<head>*<title>*Wartungsarbeiten*</title>*"
    Const WebServerErrorPattern As String = "*<html>*<head>*<title>Apache Tomcat*Error report</title>*"
    Const WebServerErrorPattern2 As String = "*<html>*<head>*<title>*503*</title>*"
    Const WebServerLoginErrorPattern As String = "*<html>*<head>*<title>*Anmeldung fehlgeschlagen</title>*"
    Const WebServerFileNotFoundPattern As String = "*<html>*<head>*<title>*File not found*</title>*"
    Const WebServerFileNotFoundPattern2 As String = "*<html>*<head>*<title>*404*</title>*"
    Const WebServerForwardPattern As String = "*<head>*refresh*vendor-portal.example*</head>*"
    ''' <summary>
    ''' Font colour whose marked text StripHtmlError extracts. Only this colour turns on the
    ''' title-pattern fallback there.
    ''' </summary>
    Const ERROR_COLOR As String = "red"
    Const WARNING_COLOR As String = "brown"

    ''' <summary>
    ''' Nothing is accepted for oBGWorker. DummyInetTransferProgress.Instance gives a sink that
    ''' ignores all status calls.
    ''' </summary>
    Sub New(oBGWorker As IProgress)
        m_SyncSystem = oBGWorker
    End Sub

    Public ReadOnly Property ReponseBody As Byte()
        Get
            Return m_ByteResponseBody
        End Get
    End Property

    Public ReadOnly Property HTMLError As String
        Get
            Return m_HTMLError
        End Get
    End Property

    ''' <summary>
    ''' Never throws to the caller. A failure returns "Fehler " followed by the exception text and
    ''' dumps the request body to the temp folder, so callers must tell error text from a real
    ''' answer by that prefix.
    ''' </summary>
    Public Shared Function PostForm(oMime As IHttpRequestBody, PostURL As String, Optional nTimeoutMs As Integer = 1000000, Optional oCredentials As ICredentials = Nothing) As String
        Try
            Dim bytePostData As Byte() = oMime.GetMimeData()

            ' With the debug flag set, the outgoing body is written to a temp file before it is
            ' sent. DumpRequest swallows its own errors, so a failed dump does not stop the post.
            If mdTools.IsDebugFlagTrue("DumpPostFormRequestData", False) Then
                DumpRequest("/~clIntetTransfer.PostForm.RequestBody", PostURL, oMime.GetMimeData())
            End If

            Dim objRequest As WebRequest = mdEService.CreateWebRequest(PostURL)
            objRequest.Method = "POST"
            objRequest.Timeout = nTimeoutMs
            objRequest.ContentLength = bytePostData.Length
            objRequest.ContentType = oMime.GetContentType()
            If oCredentials IsNot Nothing Then
                objRequest.Credentials = oCredentials
            End If

            Dim byteContent As Byte()

            Dim oRequestStream As IO.Stream = objRequest.GetRequestStream
            Dim i As Integer = 0
            ' With Min giving the smaller value, a 2500-byte body goes out as 1000, 1000 and then
            ' 500 bytes. An empty body gives a piece size of 0, and the loop does not run.
            Dim nSendPieces As Integer = mdTools.Min(1000, bytePostData.Length)
            Do While (i < bytePostData.Length)
                oRequestStream.Write(bytePostData, i, nSendPieces)
                i += nSendPieces
                nSendPieces = mdTools.Min(nSendPieces, bytePostData.Length - i)
                ' DoEvents between pieces keeps a Windows Forms message loop responsive during a
                ' long upload made on the UI thread.
                System.Windows.Forms.Application.DoEvents()
            Loop
            oRequestStream.Close()

            Try
                Dim objResponse As HttpWebResponse = objRequest.GetResponse
                Dim oResponseStream As IO.Stream = objResponse.GetResponseStream
                Dim oBinaryReader As New IO.BinaryReader(oResponseStream)
                Dim oByteList = New List(Of Byte())
                Dim byteBuffer() As Byte
                Dim nContentLength As Integer = 0

                'alles lesen
                Do
                    ' BinaryReader.ReadBytes returns fewer than 1024 bytes only at the end of the
                    ' stream, so a short chunk ends the loop. For example, 2500 bytes arrive as
                    ' 1024, 1024 and 452, and a body of exactly 2048 ends with an extra empty
                    ' chunk.
                    byteBuffer = oBinaryReader.ReadBytes(&H400)

                    oByteList.Add(byteBuffer)
                    nContentLength += byteBuffer.Length
                Loop Until byteBuffer.Length <> &H400

                ' Joins the chunks into one array of the exact total length. With 0 bytes, the
                ' range 0 To -1 gives an empty array.
                ReDim byteContent(0 To (nContentLength - 1))

                Dim nOffset = 0
                For Each b In oByteList
                    Array.Copy(b, 0, byteContent, nOffset, b.Length)
                    nOffset += b.Length
                Next

                ' The body is decoded only when the response names a charset. Otherwise the bytes
                ' already read are dropped and "" is returned.
                If objResponse.CharacterSet <> "" Then 'z.B. ISO-8859-1", "UTF-8"...
                    Return (New StreamReader(New IO.MemoryStream(byteContent), System.Text.Encoding.GetEncoding(objResponse.CharacterSet))).ReadToEnd
                Else
                    Return ""
                End If
            Catch ex As Exception
                ' The two failure paths dump under different names: _1 for errors while getting or
                ' reading the response, and _2 for errors while building or sending the request.
                DumpRequest("/~clIntetTransfer.PostForm.RequestBody_1", PostURL, oMime.GetMimeData())
                Return "Fehler " & ex.ToString
            End Try

        Catch ex As Exception
            DumpRequest("/~clIntetTransfer.PostForm.RequestBody_2", PostURL, oMime.GetMimeData())
            Return "Fehler " & ex.ToString
        End Try
    End Function

    Private Shared Sub DumpRequest(strName As String, strUrl As String, oData As Byte())
        Try
            ' The file goes into the system temp directory, and WriteAllBytes overwrites any
            ' earlier dump of the same name.
            Dim myTempFile As String = IO.Path.GetTempPath & IO.Path.DirectorySeparatorChar & strName
            TraceInfo("Dumping request body to " & myTempFile & " url was " & strUrl)
            IO.File.WriteAllBytes(myTempFile, oData)
        Catch ex As Exception
            LogException("clInetTransfer.DumpRequest", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Never throws to the caller, because every failure ends in the outer catch, which fills
    ''' m_HTMLError and returns Nothing. On success the caller owns the returned clRequestStream and
    ''' must Close it.
    ''' </summary>
    Function GetStream(oMime As clMimeData, PostURL As String, gZip As Boolean) As clRequestStream
        Try

            If oMime Is Nothing Then
                Throw New MimevelException("clINetTransfer.GetStream(): oMime is null")
            End If

            Dim oPostdata As Byte() = oMime.GetMimeData()

            If oPostdata Is Nothing Then
                Throw New MimevelException("clINetTransfer.GetStream(): PostData is null")
            End If


            ' The threshold counts decimal megabytes, but the logged size is in MiB. For example,
            ' 31,457,280 bytes passes the test and is logged as 30.
            If oPostdata.Length > 30 * 1000 * 1000 Then 'bigger than 30 MB
                LogWarning("clINetTransfer.GetStream", "large request in GetStream. Size=" & oPostdata.Length / 1024 / 1024 & " MiB to " & PostURL, Nothing)
            End If

            ' Masks the URL-encoded password in the traced URL. strLogUrl keeps the masked form
            ' for the redirect-phase logs.
            Trace("IETransfer:Postform", PostURL.Replace("&password=" & mdEService.UrlEncode(mdGlobals.Settings.DBProps.PWD.StringValue), "&password=*******"), "")
            Dim strLogUrl As String = PostURL.Replace("&password=" & mdEService.UrlEncode(mdGlobals.Settings.DBProps.PWD.StringValue), "&password=*******")

            ' ServicePointManager is process-wide, so this limit also applies to every other
            ' connection the program opens later.
            System.Net.ServicePointManager.DefaultConnectionLimit = 50

            ' The POST loop and the redirect loop below share this retry budget, so failures in
            ' the first phase leave fewer attempts for the second.
            Dim nRetries As Integer = mdGlobals.Settings.DBProps.MaxHttpConnectRetries.Value
            Dim strRedirect As String = Nothing

            ' This is a post-test loop, so one attempt is made even when the configured retry
            ' count is 0 or less.
            Do
                Try

                    Dim oHTTP As HttpWebRequest = SendRequest(PostURL, oMime.GetContentType(), oPostdata) 'posten und response bekommen
                    Dim myWebResponse As HttpWebResponse = Nothing
                    Try
                        myWebResponse = CType(oHTTP.GetResponse(), HttpWebResponse)
                    Catch ex As WebException
                        Dim r As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
                        ' GetResponse throws a WebException for non-success statuses. Because
                        ' SendRequest turns off automatic redirects, a 302 arrives here and is
                        ' accepted as the response so that the redirect branch below can handle
                        ' it.
                        If r IsNot Nothing AndAlso r.StatusCode = 302 Then
                            myWebResponse = r
                        Else
                            'Bei einem Statuscode 429 returnen wir einen retryable Error,
                            '> Nach einer Retry-After-Wartezeit Fehler bis zu einer Abbruchgrelenze hoch
                            If r IsNot Nothing AndAlso r.StatusCode = 429 Then
                                Dim nRetryAfter As Integer = mdTypes.MakeInt(r.GetResponseHeader("Retry-After"))
                                If nRetryAfter > 0 Then
                                    Threading.Thread.Sleep(nRetryAfter)
                                End If
                                ' This increment offsets the decrement in the clRetryableException
                                ' handler below, so a 429 answer does not use up the retry budget.
                                nRetries += 1
                                Throw New clRetryableException("clINetTransfer.GetStream(): ex.Message=" & ex.Message & " Retry-After=" & nRetryAfter & " " & PostURL.Replace(mdGlobals.Settings.DBProps.PWD.Value, "******"), ex)
                            End If
                            ' Any other HTTP error or transport failure becomes retryable, and the
                            ' password value is masked in the message.
                            Throw New clRetryableException("clINetTransfer.GetStream(): ex.Message=" & ex.Message & " Status=" & ex.Status & " " & PostURL.Replace(mdGlobals.Settings.DBProps.PWD.Value, "******"), ex)
                        End If
                    End Try
                    If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("warte auf Antwort (Response ok)")

                    If myWebResponse Is Nothing Then
                        Throw New clRetryableException("clINetTransfer.GetStream(): myWebResponse is null")
                    End If

                    If myWebResponse.StatusCode = 302 OrElse myWebResponse.StatusCode = 301 OrElse myWebResponse.StatusCode = 303 Then
                        strRedirect = mdTools.Coalesce(myWebResponse.Headers("Location"), "")
                        If strRedirect.StartsWithCI("http://") Then
                            strRedirect = "https://" & strRedirect.Substring(7)
                        End If
                        Trace("clInetTransfer: following redirect to " & strRedirect, "", "")
                        Exit Do
                    End If

                    Return DownloadResponse(oHTTP, myWebResponse, gZip)

                Catch ex As System.Security.Authentication.AuthenticationException
                    LogException("clINetTransfer.GetStream", ex)
                    Throw

                Catch ex As WebException
                    ' Each retryable failure costs one attempt and waits one second. When the
                    ' budget runs out, the exception is rethrown into the outer catch.
                    LogException("clINetTransfer.GetStream", ex)
                    nRetries -= 1
                    If nRetries <= 0 Then Throw
                    Threading.Thread.Sleep(1000)
                Catch ex As clRetryableException
                    LogException("clINetTransfer.GetStream", ex)
                    nRetries -= 1
                    If nRetries <= 0 Then Throw
                    Threading.Thread.Sleep(1000)
                End Try
            Loop While nRetries > 0

            ' Redirect phase: a fresh request is built for the recorded Location and goes through
            ' DownloadResponse, using whatever retries the POST loop left.
            If IsNotEmpty(strRedirect) Then
                TraceInfo("Following redirect to " & strRedirect)
                Do
                    Try
                        Dim oDownLoadResultHttp = mdEService.CreateHttpWebRequest(strRedirect)
                        Dim oDownLoadResultResponse As HttpWebResponse = CType(oDownLoadResultHttp.GetResponse(), HttpWebResponse)
                        If oDownLoadResultResponse Is Nothing Then
                            Throw New clRetryableException("clINetTransfer.GetStream(): oDownloadResultResponse is null")
                        End If
                        Return DownloadResponse(oDownLoadResultHttp, oDownLoadResultResponse, gZip)

                    Catch ex As WebException
                        LogException("clINetTransfer.GetStream (POST): WebException. url=" & strLogUrl, ex)
                        nRetries -= 1
                        ' The debug flag turns off retries here, so the first failure propagates.
                        If nRetries <= 0 OrElse IsDebugFlagTrue("DISABLE_INET_TRANSFER_SEND_RETRIES", False) Then Throw
                        TraceInfo("WebException=> trying again in 1000 ms")
                        Threading.Thread.Sleep(1000)
                    Catch ex As IO.IOException
                        LogException("clINetTransfer.GetStream (POST): IOException url=" & strLogUrl, ex)
                        nRetries -= 1
                        If nRetries <= 0 OrElse IsDebugFlagTrue("DISABLE_INET_TRANSFER_SEND_RETRIES", False) Then Throw
                        TraceInfo("IOException=> trying again in 1000 ms")
                        Threading.Thread.Sleep(1000)
                    Catch ex As clRetryableException
                        LogException("clINetTransfer.GetStream (POST): IOException url=" & strLogUrl, ex)
                        nRetries -= 1
                        If nRetries <= 0 OrElse IsDebugFlagTrue("DISABLE_INET_TRANSFER_SEND_RETRIES", False) Then Throw
                        TraceInfo("IOException=> trying again in 1000 ms")
                        Threading.Thread.Sleep(1000)
                    Catch ex As Exception
                        m_strContent = ""
                        m_HTMLError = "Die Anfrage wurde nicht beantwortet, Übertragung abgebrochen. " & vbNewLine & vbNewLine & vbNewLine & "Details:" & vbNewLine & ex.ToString

                        Throw
                    End Try
                Loop While nRetries > 0
            End If

        Catch ex As Exception
            ' Every exception from the steps above ends here, so the caller sees Nothing and finds
            ' the details in HTMLError.
            m_HTMLError = "Probleme bei der Übertragung. " & vbNewLine & vbNewLine & vbNewLine & "Details:" & vbNewLine & ex.ToString
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the POST, writes the body and returns the request without reading the answer.
    ''' GetStream then calls GetResponse on it.
    ''' </summary>
    Private Function SendRequest(PostURL As String, strContentType As String, PostData As Byte()) As HttpWebRequest

        Dim oResult = New clRequestStream
        'Send the request to the Web Server
        Dim httpReq As HttpWebRequest = mdEService.CreateHttpWebRequest(PostURL)

        Dim oRequestStream As IO.Stream = Nothing

        httpReq.Method = "POST"
        ' The timeout is in milliseconds, so 1,000,000 allows 1000 seconds.
        httpReq.Timeout = 1000000    'Timeout after 1000 seconds

        ' Redirects come back as 3xx responses, which lets GetStream rewrite the Location to https
        ' and fetch it itself.
        httpReq.AllowAutoRedirect = False

        If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("Warte auf Übertragung")

        httpReq.ContentLength = PostData.Length
        httpReq.ContentType = strContentType

        oRequestStream = httpReq.GetRequestStream

        Dim i As Integer = 0
        Dim nSendPieces As Integer = mdTools.Min(1000, PostData.Length)
        While (i < PostData.Length)
            ' A pending cancellation stops further pieces from being written. The request stream
            ' is still closed and the request is still returned.
            If m_SyncSystem IsNot Nothing AndAlso m_SyncSystem.CancellationPending Then
                Exit While
            End If
            oRequestStream.Write(PostData, i, nSendPieces)
            i += nSendPieces
            nSendPieces = mdTools.Min(nSendPieces, PostData.Length - i)
            System.Windows.Forms.Application.DoEvents()
            If m_SyncSystem IsNot Nothing Then
                ' Reports progress after each piece. For example, i = 1000 of 2500 bytes gives
                ' 1000 / 25 = 40 %, shown as "1 kB/2 kB" because the kB values use integer
                ' division by 1000.
                m_SyncSystem.NotifyStatus("Übertragung " & CInt(i / (PostData.Length / 100)).ToString & " %  (" & (i \ 1000).ToString("N0") & " kB/" & (PostData.Length \ 1000).ToString("N0") & " kB)")
            End If
        End While

        oRequestStream.Close()

        If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("warte auf Antwort")
        Return httpReq
    End Function

    ''' <summary>
    ''' Wraps a response that has already been received into a clRequestStream. When the body is
    ''' text, it is read here first and checked for a server error page.
    ''' </summary>
    Private Function DownloadResponse(oHTTP As HttpWebRequest, myWebResponse As HttpWebResponse, gZip As Boolean) As clRequestStream

        Dim nRetries As Integer = mdGlobals.Settings.DBProps.MaxHttpConnectRetries.Value
        Dim oResponseStream As IO.Stream
        Dim oResult = New clRequestStream
        Do
            Try
                ' Gzip decompression is applied only when the server labels the body
                ' application/x-gzip, compared without case. A charset on the response also turns
                ' it off.
                If gZip AndAlso Not String.Equals(myWebResponse.ContentType, "application/x-gzip", StringComparison.InvariantCultureIgnoreCase) Then gZip = False
                If String.IsNullOrEmpty(myWebResponse.CharacterSet) AndAlso gZip Then
                    ' The buffer size &H200000 is 2,097,152 bytes.
                    oResponseStream = New GZip.GZipInputStream(myWebResponse.GetResponseStream, CInt(&H200000)) 'und dann die Antwort (Binary)
                Else
                    oResponseStream = myWebResponse.GetResponseStream() 'und dann die Antwort (Binary)
                End If
                If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("warte auf Antwort (Stream ok)")
                ' When a charset is present, the whole body is read as text into m_strContent and
                ' scanned for error text. The stream is handed on only when no error text is
                ' found, so a found error leaves oStream as Nothing.
                If Not (String.IsNullOrEmpty(myWebResponse.CharacterSet)) Then
                    Dim oReader As New StreamReader(oResponseStream, System.Text.Encoding.GetEncoding(myWebResponse.CharacterSet))
                    m_strContent = oReader.ReadToEnd()
                    Dim strHTMLError As String = StripHtmlError(m_strContent, ERROR_COLOR)
                    If IsNotEmpty(strHTMLError) Then
                        m_HTMLError = "Die Anfrage wurde mit einem Fehler beantwortet, Übertragung abgebrochen." & vbNewLine & strHTMLError
                    Else
                        oResult.oStream = oResponseStream
                    End If
                Else
                    oResult.oStream = oResponseStream
                End If
                ' The response and request are attached on every successful path, so
                ' clRequestStream.Close can abort the request and release the response even when
                ' oStream stays Nothing.
                oResult.oResponse = myWebResponse
                oResult.oRequest = oHTTP
                Return oResult
            Catch ex As WebException
                LogException("clINetTransfer.GetStream (POST): WebException. url=" & oHTTP.RequestUri.GetLeftPart(UriPartial.Path), ex)
                ' Network and IO failures here cost one retry each and wait one second before the
                ' next attempt.
                nRetries -= 1
                If nRetries <= 0 OrElse IsDebugFlagTrue("DISABLE_INET_TRANSFER_SEND_RETRIES", False) Then Throw
                TraceInfo("WebException=> trying again in 1000 ms")
                Threading.Thread.Sleep(1000)
            Catch ex As IO.IOException
                LogException("clINetTransfer.GetStream (POST): IOException url=" & oHTTP.RequestUri.GetLeftPart(UriPartial.Path), ex)
                nRetries -= 1
                If nRetries <= 0 OrElse IsDebugFlagTrue("DISABLE_INET_TRANSFER_SEND_RETRIES", False) Then Throw
                TraceInfo("IOException=> trying again in 1000 ms")
                Threading.Thread.Sleep(1000)
            Catch ex As Exception
                ' Any other error sets the message and is rethrown without a retry.
                m_strContent = ""
                m_HTMLError = "Die Anfrage wurde nicht beantwortet, Übertragung abgebrochen. " & vbNewLine & vbNewLine & vbNewLine & "Details:" & vbNewLine & ex.ToString
                Throw
            End Try
        Loop While nRetries > 0
        Throw New MimevelException("No retries left")
    End Function

    ''' <summary>
    ''' Never throws. On success ReponseBody holds the bytes; on failure HTMLError is non-empty.
    ''' </summary>
    Sub PostForm2(oMime As clMimeData, PostURL As String, gZip As Boolean)
        Try
            Dim oConnection As clRequestStream = Nothing
            Try
                oConnection = GetStream(oMime, PostURL, gZip)
                ' A Nothing connection or stream means GetStream failed or DownloadResponse found
                ' error text. The thrown message reuses m_HTMLError, so the catch below keeps it.
                If oConnection Is Nothing OrElse oConnection.oStream Is Nothing Then
                    Throw New MimevelException(If(IsNotEmpty(m_HTMLError), m_HTMLError, "clInetTransfer:PostForm2 Downloadstream kaputt"))
                End If

                Dim myReader As BinaryReader = New BinaryReader(oConnection.oStream)

                'alles lesen
                Dim oByteList = New List(Of Byte())
                Dim byteBuffer() As Byte
                Dim nContentLength As Integer = 0
                Do
                    ' Reads 1024-byte chunks until a short one, the same way as in PostForm, and
                    ' reports the running kB count after each chunk.
                    byteBuffer = myReader.ReadBytes(&H400)

                    oByteList.Add(byteBuffer)
                    nContentLength += byteBuffer.Length
                    If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("warte auf Antwort (" & (nContentLength / 1024).ToString("n") & "kB)")
                Loop Until byteBuffer.Length <> &H400

                ReDim m_ByteResponseBody(nContentLength)

                Dim nOffset = 0
                For Each b In oByteList
                    ' Copies each chunk to the next free offset, so the bytes keep the order in
                    ' which they were read.
                    Array.Copy(b, 0, m_ByteResponseBody, nOffset, b.Length)
                    nOffset += b.Length
                Next

                If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("warte auf Antwort (Stream gelesen)")

                ' Recomputed from the text that DownloadResponse read. When no error marker is
                ' present, this is "", which callers take as success.
                m_HTMLError = StripHtmlError(m_strContent, ERROR_COLOR)

            Catch ex As Exception
                m_strContent = ""
                ' Keeps an earlier, more specific message, such as the one set by GetStream or
                ' thrown just above.
                If (String.IsNullOrEmpty(m_HTMLError)) Then
                    m_HTMLError = "Die Anfrage wurde nicht beantwortet, Übertragung abgebrochen." & vbNewLine & vbNewLine & "Details: " & ex.Message
                End If
            End Try

            ' Runs whether or not reading failed. Close aborts the request and releases the stream
            ' and the response.
            If oConnection IsNot Nothing Then
                oConnection.Close()
            End If
            Trace("IETransfer:Document complete", m_strContent, "")
            If m_SyncSystem IsNot Nothing Then m_SyncSystem.NotifyStatus("Übertragung beendet")
        Catch ex As Exception
            m_HTMLError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' WebExceptions are always rethrown. Other failures give Nothing, or an MimevelException
    ''' when bThrowException is set. An answer without a charset or stream gives "".
    ''' </summary>
    Public Shared Function GetPage(strURL As String, Optional additonalHeaders As Dictionary(Of String, String) = Nothing, Optional bThrowException As Boolean = False) As String

        Try
            Dim objRequest As WebRequest = mdEService.CreateWebRequest(strURL)

            objRequest.Method = "GET"

            If additonalHeaders IsNot Nothing Then
                For Each header In additonalHeaders
                    ' Each dictionary entry is added as a raw header name and value.
                    objRequest.Headers.Add(header.Key, header.Value)
                Next
            End If

            ' GetResponse throws a WebException for HTTP error statuses, and the catch passes it
            ' on unchanged.
            Dim objResponse As HttpWebResponse = objRequest.GetResponse
            Dim responseStream As IO.Stream = objResponse.GetResponseStream
            If responseStream IsNot Nothing AndAlso Not String.IsNullOrEmpty(objResponse.CharacterSet) Then
                Return (New StreamReader(responseStream, System.Text.Encoding.GetEncoding(objResponse.CharacterSet))).ReadToEnd
            Else
                Return ""
            End If
        Catch ex As Exception
            If TypeOf ex Is WebException Then
                Throw
            End If
            If bThrowException Then
                Throw New MimevelException(ReadErrorMessage(ex))
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' For a WebException this returns the body of the server's error response, or Nothing when no
    ''' HTTP response came back, as with a timeout. For any other exception it returns the message.
    ''' </summary>
    Friend Shared Function ReadErrorMessage(ex As Exception) As String
        Dim wex = TryCast(ex, WebException)
        If wex Is Nothing Then
            Return ex.Message
        End If
        Return ReadResponse(wex.Response)
    End Function

    Public Shared Function ReadResponse(oResponse As WebResponse) As String

        Dim httpResponse = TryCast(oResponse, HttpWebResponse)
        If httpResponse Is Nothing Then
            Return Nothing
        End If

        Dim oEncoding = System.Text.Encoding.UTF8
        If Not String.IsNullOrEmpty(httpResponse.CharacterSet) Then
            ' Quotes around the charset are removed, so a quoted utf-8 becomes utf-8 before the
            ' lookup. A name GetEncoding does not know makes it throw.
            oEncoding = System.Text.Encoding.GetEncoding(httpResponse.CharacterSet.Trim({""""c}))
        End If


        Return ReadResponseStream(oResponse.GetResponseStream(), If(httpResponse IsNot Nothing, oEncoding, Nothing))
    End Function

    ''' <summary>
    ''' The Using block disposes the StreamReader, which also closes the stream passed in, so that
    ''' stream cannot be read again afterwards.
    ''' </summary>
    Public Shared Function ReadResponseStream(ByVal oResponseStream As IO.Stream, Optional ByVal oEncoding As System.Text.Encoding = Nothing) As String
        If oResponseStream Is Nothing Then
            Return Nothing
        End If

        If oEncoding Is Nothing Then oEncoding = System.Text.Encoding.UTF8

        Using sr = New IO.StreamReader(oResponseStream, oEncoding)
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Returns the text of the first font element in the given colour. For the error colour only,
    ''' it falls back to recognising whole error pages by their title, and it returns "" when
    ''' nothing matches.
    ''' </summary>
    Friend Shared Function StripHtmlError(strHtml As String, Optional strColor As String = ERROR_COLOR) As String
        Dim nLeft As Integer
        Dim nRight As Integer
        Dim nPos As Integer
        Dim strTag = "<font color=""" & strColor & """>"

        Dim strResult = ""

        If (strHtml Like "*" & strTag & "*") Then
            ' InStr is 1-based and returns 0 when the text is not found. The text taken runs from
            ' just after the opening tag to the first </font> after it; for example, "<font
            ' color="red">Login<br>fehlt</font>" gives Mid "Login<br>fehlt".
            nPos = InStr(1, strHtml, strTag)
            If nPos > 0 Then
                nLeft = nPos + Len(strTag)
                nRight = InStr(nLeft, strHtml, "</font>")

                If nRight > 0 Then
                    strResult = Replace(Replace(Mid(strHtml, nLeft, nRight - nLeft), "<br>", vbNewLine, StringComparison.InvariantCulture), vbTab, "", StringComparison.InvariantCulture)
                End If
            End If
        End If
        ' The title fallback runs only when the error colour produced nothing, and it checks just
        ' the first 500 characters of the page.
        If strResult = "" AndAlso strColor = ERROR_COLOR Then
            strTag = Left(strHtml, 500)
            ' The order of the checks matters. A title holding both 503 and Wartungsarbeiten
            ' matches the 503 pattern first and gives the general access message, not the
            ' maintenance message.
            If strTag Like WebServerErrorPattern OrElse strTag Like WebServerErrorPattern2 Then
                Return "Zugriff auf den Internet-Dienst fehlgeschlagen"
            ElseIf strTag Like WebServerMaintenancePattern Then
                Return "Der Internet-Dienst ist zur Zeit wegen Wartungsarbeiten nicht verfügbar"
            ElseIf strTag Like WebServerLoginErrorPattern Then
                Return "Anmeldung fehlgeschlagen - Login-Name oder Passwort falsch"
            ElseIf strTag Like WebServerFileNotFoundPattern OrElse strTag Like WebServerFileNotFoundPattern2 Then
                Return "Zugriff auf den Internet-Dienst fehlgeschlagen (Datei nicht gefunden)"
            ElseIf strTag Like WebServerForwardPattern Then
                Return "Der Server hat auf die Hauptseite weitergeleitet"
            End If
        End If

        ' HtmlDecode turns entities such as &uuml; into ü.
        Return HttpUtility.HtmlDecode(strResult)
    End Function

    ''' <summary>
    ''' Downloads the whole body as bytes and decodes it with the given encoding, UTF-8 by default,
    ''' ignoring any charset the server sends. Any failure is traced and gives Nothing.
    ''' </summary>
    Public Shared Function DownloadPage(strURL As String, Optional codepage As Encoding = Nothing) As String

        Try
            If codepage Is Nothing Then codepage = Encoding.UTF8
            Dim b() = mdEService.CreateWebClient().DownloadData(strURL)

            Return codepage.GetString(b)
        Catch ex As Exception
            Trace("clInetTransfer.DownloadPage", strURL & " :" & ex.ToString, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An IProgress that ignores status text. CancellationPending is always False, so uploads are
    ''' never cut short. The shared Instance lets callers reuse one object.
    ''' </summary>
    Public Class DummyInetTransferProgress
        Implements IProgress
        Public Shared Instance As DummyInetTransferProgress = New DummyInetTransferProgress()
        Public ReadOnly Property CancellationPending As Boolean Implements IProgress.CancellationPending
            Get
                Return False
            End Get
        End Property

        Public Sub NotifyStatus(strStatus As String) Implements IProgress.NotifyStatus
            'nichts tun
        End Sub
    End Class

    ''' <summary>
    ''' Bundles the request, response and open stream of one transfer so that Close can release them
    ''' together.
    ''' </summary>
    Public Class clRequestStream
        Implements IDisposable
        ''' <summary>
        ''' Stream, wenn GetStream erfolgreich ohne Übertragungsfehler
        ''' </summary>
        ''' <remarks></remarks>
        Public oStream As System.IO.Stream
        Public oResponse As HttpWebResponse
        Public oRequest As WebRequest
        Public oXmlReader As Xml.XmlReader
        Public Sub New()
            'nichts
        End Sub

        Public Sub Close()
            ' The request is aborted first, so a pending transfer stops before the reader, stream
            ' and response are closed.
            If oRequest IsNot Nothing Then
                oRequest.Abort()
                oRequest = Nothing
            End If

            If oXmlReader IsNot Nothing Then
                oXmlReader.Close()
                oXmlReader.Dispose()
                oXmlReader = Nothing
            End If

            If oStream IsNot Nothing Then
                oStream.Close()
                oStream.Dispose()
                oStream = Nothing
            End If
            If oResponse IsNot Nothing Then
                oResponse.Close()
                oResponse.Dispose()
            End If
        End Sub
        ''' <summary>
        ''' The flag is ignored, so both Dispose paths do the same Close.
        ''' </summary>
        Public Sub Dispose(bDisposing As Boolean)
            Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class


    ''' <summary>
    ''' Ein Error, der ein Retry und nicht sofortiges stoppen erlaubt
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clRetryableException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
        ''' <summary>
        ''' The inner message is appended to the text. innerException must not be Nothing, because
        ''' its Message is read here.
        ''' </summary>
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message & vbCrLf & "Exception: " & innerException.Message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' The caller implements this to show status text and to ask for cancellation. In this file
    ''' only SendRequest reads CancellationPending.
    ''' </summary>
    Public Interface IProgress
        Sub NotifyStatus(strStatus As String)
        ReadOnly Property CancellationPending As Boolean
    End Interface

    Public Enum enInetStatus As Integer
        notInitialized = 0
        Ready = 1
        transfering = 2
        Completed = 3
        BrowserDied = 4
        Corrupted = 5
    End Enum

End Class
