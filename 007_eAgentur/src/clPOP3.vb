' Two mail clients that share one ISimpleMailClient surface: an IMAP wrapper that delegates to an
' external Imap library, and a hand-written POP3 client over a TcpClient stream. Both parse the
' server text through clFetchEMailHelper.ParseServerHostWithParams, choose port and TLS mode, and
' then log in. Connect must run first, because it fills the message list that Count, GetMail,
' DeleteMail and SetReadFlag index by zero-based position. The POP3 client reads the server byte
' by byte through ReadNextLine. GetResponse handles single-line replies and GetMultiLineResponse
' handles dot-terminated replies. CheckResponse turns error replies into exceptions.
Imports System.Net.Sockets
Imports System.IO
Imports System.Net.Security
Imports System.Text
Imports mimevel.common.Exceptions

Friend Class clIMap4Client
    Implements ISimpleMailClient

    ''' <summary>
    ''' Holds the logged-in session that every later call goes through, so it exists for the
    ''' client's whole lifetime.
    ''' </summary>
    Private moImap4Client As New garveLin.Net.Tools.Imap.Imap
    Private mstrServerx As String
    Private mstrUser As String


    ''' <summary>
    ''' Holds the server identifiers of the unseen INBOX messages, in the order the library returned
    ''' them; position n here is mail index n for the interface methods.
    ''' </summary>
    Private mlstMessages As New List(Of String)

    Public ReadOnly Property Count As Integer Implements ISimpleMailClient.Count
        Get
            Return mlstMessages.Count
        End Get
    End Property

    Public Function GetMail(nMail As Integer) As String Implements ISimpleMailClient.GetMail
        ' Maps the zero-based index to the stored identifier, so an index of Count or more throws
        ' from the list before any server call.
        Return moImap4Client.FetchMessageAsEML(mlstMessages(nMail))
    End Function

    Friend ReadOnly Property ServerName As String Implements ISimpleMailClient.ServerName
        Get
            Return mstrServerx
        End Get
    End Property

    Friend ReadOnly Property UserName As String Implements ISimpleMailClient.UserName
        Get
            Return mstrUser
        End Get
    End Property

    Public Property Progress As clProgressCallback Implements ISimpleMailClient.Progress


    Public Sub Connect(strServerx As String, strUser As String, strPassword As String,
                       Optional bCheckRemoteCertificate As Boolean = True) Implements ISimpleMailClient.Connect
        mstrServerx = strServerx
        mstrUser = strUser

        Dim objImap As New garveLin.Net.Tools.Imap.Imap
        Const DEFAULT_PORT_NORMAL = 143
        Const DEFAULT_PORT_SECURE = 993
        Dim SHPI = clFetchEMailHelper.ParseServerHostWithParams(strServerx)
        If SHPI Is Nothing Then Throw New MimevelException("Invalid server specification: " & strServerx)
        Dim bSecure = SHPI.SSL  '1st guess
        Dim bUseStartTLS = SHPI.StartTLS   '2nd guess
        Dim imapPort As Integer

        imapPort = SHPI.Port
        If SHPI.NoCertCheck Then bCheckRemoteCertificate = False
        ' Port 993 forces implicit TLS and cancels STARTTLS whatever the parsed flags say; this
        ' check runs before the zero-port default, so an explicit 993 never gets a plain
        ' connection.
        If imapPort = 993 Then bSecure = True : bUseStartTLS = False
        ' Port 0 means none was given: for example, a spec with SSL set and no port resolves to
        ' 993, and one without SSL resolves to 143.
        If imapPort = 0 Then
            If bSecure Then
                imapPort = DEFAULT_PORT_SECURE
            Else
                imapPort = DEFAULT_PORT_NORMAL
            End If
        End If

        Dim validateServerCertificate As RemoteCertificateValidationCallback
        ' Nothing leaves certificate validation to the library default; otherwise the lambda
        ' returns True for every certificate and policy error.
        If bCheckRemoteCertificate Then
            validateServerCertificate = Nothing
        Else
            validateServerCertificate = Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As SslPolicyErrors) True
        End If

        moImap4Client.Login(SHPI.Host, CType(imapPort, UShort), strUser, strPassword, bSecure, bUseStartTLS, validateServerCertificate)
        ' The message list is filled right after login, so Count is only meaningful after Connect.
        ListMails()

    End Sub

    Private Sub ListMails()
        ' Only INBOX is selected, and only its unseen items are listed; read messages are never
        ' offered.
        moImap4Client.SelectFolder("INBOX")

        Dim lstUnseen As List(Of String) = moImap4Client.GetUnseenItems()
        For Each item In lstUnseen
            mlstMessages.Add(item)

        Next

    End Sub

    Public Sub DeleteMail(nMail As Integer) Implements ISimpleMailClient.DeleteMail
        moImap4Client.DeleteMessage(mlstMessages(nMail))
    End Sub

    Public Sub SetReadFlag(nMail As Integer) Implements ISimpleMailClient.SetReadFlag
        moImap4Client.SetSeen(mlstMessages(nMail))
    End Sub

    Public Sub Disconnect() Implements ISimpleMailClient.Disconnect
        moImap4Client.LogOut()
    End Sub

    ''' <summary>
    ''' Passes the keep-alive interval straight to the library's IDLE support and returns its
    ''' notification object unchanged.
    ''' </summary>
    Public Function Idle(keepAliveInterval As TimeSpan) As garveLin.Net.Tools.Imap.Imap.Imap4IdleNotification
        Return moImap4Client.Idle(keepAliveInterval)
    End Function

End Class

''' <summary>Einfacher POP3 Client</summary>
''' <remarks>
''' Achtung: Dies ist kein vollständiges POP3-Protokoll. Derzeit unterstützt
''' diese Klasse nur das Abholen und Löschen von E-Mails.
''' Nach dem Abholen der Nachricht muss manuell DeleteCurrentMail aufgerufen werden,
''' um die Nachricht auf dem Server zu löschen.
''' </remarks>
Public Class clPOP3
    Implements ISimpleMailClient

    ''' <summary>
    ''' Commands that take an argument end in a space, so the argument is simply appended, e.g.
    ''' "RETR " &amp; 3 gives "RETR 3".
    ''' </summary>
    Private Class Commands
        Public Const Delete As String = "DELE "
        Public Const GetMessage As String = "RETR "
        Public Const List As String = "LIST"
        Public Const Password As String = "PASS "
        Public Const Quit As String = "QUIT"
        Public Const ServerConfirm As String = "+OK"
        Public Const ServerNoMoreData As String = "."
        Public Const User As String = "USER "
        Public Const STARTTLS As String = "STLS"
    End Class

    Private moClient As New System.Net.Sockets.TcpClient()
    Private moStream As Stream
    Private mbConnected As Boolean = False
    ''' <summary>
    ''' Filled from LIST during Connect; holds the server message numbers and sizes that all
    ''' index-based methods use.
    ''' </summary>
    Private mcolMessageList As List(Of Message)
    ''' <summary>
    ''' Starts at -1 so that the first GetNextMail moves to index 0; GetMail also sets it, which
    ''' lets DeleteCurrentMail target the last fetched mail.
    ''' </summary>
    Private mnMessageCounter As Integer = -1
    Private mstrServer As String
    Private mstrUser As String

    Public Property Progress As clProgressCallback Implements ISimpleMailClient.Progress

    Friend ReadOnly Property ServerName As String Implements ISimpleMailClient.ServerName
        Get
            Return mstrServer
        End Get
    End Property

    Friend ReadOnly Property UserName As String Implements ISimpleMailClient.UserName
        Get
            Return mstrUser
        End Get
    End Property

    ''' <summary>
    ''' Gibt an, ob gerade eine Verbindung zum Server besteht
    ''' </summary>
    Public ReadOnly Property ConnectionEstablished As Boolean
        Get
            Return mbConnected
        End Get
    End Property


    ''' <summary>
    ''' Verbindung zum Server herstellen
    ''' </summary>
    ''' <param name="strServer">Gültige Serveradresse, optional ohne smtp.; Port
    ''' durch Doppelpunkt abtrennen</param>
    Public Sub Connect(strServer As String, strUser As String, strPassword As String,
                       Optional bCheckRemoteCertificate As Boolean = True) Implements ISimpleMailClient.Connect
        mstrServer = strServer
        mstrUser = strUser
        ' An open session is ended with QUIT before the new connection is built on the same
        ' TcpClient.
        If mbConnected Then
            Disconnect()
        End If
        Try
            Dim SHPI = clFetchEMailHelper.ParseServerHostWithParams(strServer)
            If SHPI Is Nothing Then Throw New MimevelException("Invalid server specification: " & strServer)
            Dim bSecure = SHPI.SSL  '1st guess
            Dim bUseStartTLS = SHPI.StartTLS   '2nd guess
            Dim nPort As Integer

            nPort = SHPI.Port
            If SHPI.NoCertCheck Then bCheckRemoteCertificate = False
            ' When no port is given the TLS flag picks the default: 995 with SSL, 110 without.
            If nPort = 0 Then
                If bSecure Then
                    nPort = 995
                Else
                    nPort = 110
                End If
            End If

            moClient.Connect(SHPI.Host, nPort)
            ' The 995 check runs after the default is applied, so SSL-by-default and an explicit
            ' 995 both end in implicit TLS without STLS.
            If nPort = 995 Then bSecure = True : bUseStartTLS = False
            moStream = moClient.GetStream()

            ' On a plain connection the server greeting arrives unencrypted and is read here; with
            ' implicit TLS it is read only after the handshake below.
            If Not bSecure AndAlso Not CheckResponse(GetResponse()) Then

                Disconnect()
            End If
            If bUseStartTLS Then
                Send(Commands.STARTTLS)
                Dim strResponse = GetResponse()
                ' Any STLS reply that does not start with "-ERR " switches the session to TLS;
                ' after an "-ERR " reply the login goes on in plain text.
                If Not strResponse.StartsWith("-ERR ") Then
                    bSecure = True
                End If
            End If
            If bSecure Then
                Dim validateServerCertificate As RemoteCertificateValidationCallback
                If bCheckRemoteCertificate Then
                    validateServerCertificate = Nothing
                Else
                    validateServerCertificate = Function(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As SslPolicyErrors) True
                End If
                ' Wraps the network stream in TLS; from here on Send and ReadNextLine use the
                ' encrypted stream because moStream has been replaced.
                InitSSL(SHPI.Host, validateServerCertificate)

                ' Reads one more status line over the new TLS stream; with implicit TLS this is
                ' the server greeting.
                If Not CheckResponse(GetResponse()) Then Disconnect()
            End If

            'User senden
            Send(Commands.User & strUser)
            If Not CheckResponse(GetResponse()) Then Disconnect()

            'Passwort senden
            Send(Commands.Password & strPassword)
            If Not CheckResponse(GetResponse()) Then Disconnect()

            ' The flag must be set before GetMessageList, which throws InvalidOperationException
            ' when it is False.
            mbConnected = True
            mcolMessageList = GetMessageList()
        Catch ex As Exception
            Disconnect()
            ' Every failure, including the MimevelException from CheckResponse, reaches the caller
            ' as an ApplicationException carrying the original message and inner exception.
            Throw New ApplicationException(ex.Message, ex)
        End Try
    End Sub

    Public Sub InitSSL(strServer As String, certificateValidator As RemoteCertificateValidationCallback)
        'vorher: TCP/IP Socket
        Dim oSslStream As System.Net.Security.SslStream
        If certificateValidator Is Nothing Then
            oSslStream = New SslStream(moStream,
                                                          False)
        Else
            oSslStream = New SslStream(moStream,
                                                          False,
                                                          certificateValidator)
        End If


        ' The network stream's timeouts are copied so that reads and writes keep the same limits
        ' after the switch to TLS.
        oSslStream.ReadTimeout = moStream.ReadTimeout
        oSslStream.WriteTimeout = moStream.WriteTimeout
        ' Performs the handshake with the host name from the server spec, so validation without a
        ' custom callback checks the certificate against that name.
        oSslStream.AuthenticateAsClient(strServer)
        moStream = oSslStream


    End Sub

    Public Sub Disconnect() Implements ISimpleMailClient.Disconnect
        ' QUIT is sent only while the connected flag is set, and the socket is closed only when
        ' the reply passes CheckResponse.
        If mbConnected Then
            Send(Commands.Quit)
            If CheckResponse(GetResponse()) Then
                mbConnected = False
                moClient.Close()
            End If
        End If
    End Sub

    Private Sub Send(strCommand As String)
        ' The password command is traced with a masked value; every other command is traced
        ' verbatim.
        If strCommand.StartsWith(Commands.Password) Then
            Diagnostics.Trace.WriteLine("> " & Commands.Password & "****")
        Else
            Diagnostics.Trace.WriteLine("> " & strCommand)
        End If
        ' CRLF ends each command line, and the text is sent as ASCII bytes.
        Dim SendBytes() As Byte =
            System.Text.Encoding.ASCII.GetBytes(strCommand & vbCrLf)
        moStream.Write(SendBytes, 0, SendBytes.Length)
    End Sub

    Private Function GetResponse() As String

        Dim strResponse As String = ReadNextLine()
        Diagnostics.Trace.WriteLine("< " & strResponse)
        Return strResponse

    End Function

    Private Function GetMultiLineResponse(nSize As Int64) As String
        Dim strResponse As New StringBuilder
        Dim bFinished As Boolean = False


        Do Until bFinished
            Dim strRawLine As String
            strRawLine = ReadNextLine()
            ' The terminator is a line holding only a dot; the CRLF that ended the previous line
            ' is stripped so the result does not end with a line break.
            If strRawLine = Commands.ServerNoMoreData & vbCrLf Then
                If strResponse(strResponse.Length - 2) & strResponse(strResponse.Length - 1) = vbCrLf Then strResponse.Remove(strResponse.Length - 2, 2)

                bFinished = True
                Exit Do
            End If
            ' Undoes the server's dot-doubling: a data line sent as "..abc" becomes ".abc".
            If strRawLine.StartsWith("..") Then strRawLine = strRawLine.Substring(1)
            strResponse.Append(strRawLine)
            If Progress IsNot Nothing AndAlso nSize > 0 Then
                ' Compares characters received so far with the server size, e.g. 500 characters of
                ' a 2000-octet message show "(Download 25.0%)".
                Progress.SubMessage = "(Download " & (strResponse.Length / nSize * 100).ToString("N1") & "%)"
                If Progress.UserTerminated Then
                    ' The caller's cancel request aborts the transfer and Nothing is returned
                    ' instead of a partial message.
                    Return Nothing
                End If
            End If

        Loop


        Return strResponse.ToString
    End Function

    ''' <summary>
    ''' Ließt eine Zeile vom Stream
    ''' </summary>
    ''' <returns>Die gelesene Zeile als Text</returns>
    Private Function ReadNextLine() As String
        ' The static buffer belongs to this instance and is reused between calls; it is cleared at
        ' the start of each read.
        Static sReadLineBuffer As New List(Of Byte)(200)
        Dim bCRLast As Byte
        Dim nByte As Integer
        Dim bNewByte As Byte

        sReadLineBuffer.Clear()
        bCRLast = 0
        Do
            nByte = moStream.ReadByte()
            If nByte = -1 Then Exit Do
            bNewByte = CByte(nByte)
            sReadLineBuffer.Add(bNewByte)
            ' A line ends only at CR followed by LF, and that CRLF stays in the returned text; at
            ' end of stream the bytes read so far are returned.
            If bCRLast = 13 AndAlso bNewByte = 10 Then Exit Do

            bCRLast = bNewByte
        Loop

        ' Lines are decoded as UTF-8, while commands are sent as ASCII.
        Return Encoding.UTF8.GetString(sReadLineBuffer.ToArray)
    End Function

    Private Function CheckResponse(strResponse As String) _
            As Boolean

        ' An "-ERR" reply becomes a MimevelException carrying the server text.
        If IsNotEmpty(strResponse) AndAlso strResponse.Length >= 4 AndAlso (strResponse.Left(4) = "-ERR") Then
            Throw New MimevelException(strResponse)
        End If


        ' Any other reply of three or more characters that does not start with "+OK"
        ' (case-sensitive) closes the socket and throws; empty or shorter replies pass.
        If IsNotEmpty(strResponse) AndAlso (strResponse.Length >= 3 AndAlso
                                            (String.Compare(strResponse.Left(3), Commands.ServerConfirm, False, Globalization.CultureInfo.CurrentCulture) <> 0)) Then
            moClient.Close()
            mbConnected = False
            Throw New ApplicationException("Response " & strResponse &
                                           " not expected.")
        End If
        ' The function returns True whenever it does not throw.
        Return True

    End Function


#Region " Microsoft POP Extensions "

    ''' <summary>
    ''' Gibt eine Liste mit Nachrichten-ID und Größe
    ''' </summary>
    Private Function GetMessageList() As List(Of Message)
        If Not mbConnected Then Throw New InvalidOperationException("Not connected!")
        Dim colMessages As New List(Of Message)
        Dim oNextMessage As Message
        Dim strResponse() As String
        Dim strMessageList, strNextMessage() As String

        ' LIST has no separate status read, so the "+OK" line is the first element of the split
        ' response and is what CheckResponse tests.
        Send(Commands.List)
        Dim strRawResponse As String = GetMultiLineResponse(0)
        strResponse = strRawResponse.Split(New String() {vbCr, vbCrLf},
                                           StringSplitOptions.RemoveEmptyEntries)
        Diagnostics.Trace.Write(strRawResponse)
        If CheckResponse(strResponse(0)) Then
            For Each strMessageList In strResponse
                strNextMessage = strMessageList.Split(" "c)
                ' Only lines with exactly two space-separated fields are stored, e.g. "1 120"
                ' gives ID 1 and size 120; a status line with more fields is skipped.
                If strNextMessage.Length = 2 Then
                    oNextMessage = New Message
                    oNextMessage.mnID = mdTypes.MakeInt(strNextMessage(0))
                    oNextMessage.mnSize = Convert.ToInt64(strNextMessage(1))
                    colMessages.Add(oNextMessage)
                End If
            Next
        End If
        Return colMessages
    End Function

    ''' <summary>
    ''' Die gesamte nachricht vom Server übertragen
    ''' </summary>
    Private Function GetMessage(oMessage As Message) As String
        If Not mbConnected Then Throw New InvalidOperationException("Not connected!")
        ' Uses the server message number from LIST, not the list index; the size recorded from
        ' LIST drives the progress percentage.
        Send(Commands.GetMessage & oMessage.mnID)
        If Progress IsNot Nothing Then Progress.SubMessage = "(warte auf Server)"

        ' The status line is read directly here, so GetMultiLineResponse receives only the message
        ' body and terminator.
        If ReadNextLine().StartsWith("-ERR") Then Throw New MimevelException("Message does not exists")
        Return GetMultiLineResponse(oMessage.mnSize)
    End Function

    Class Message
        Public mnID As Int64
        Public mnSize As Int64
    End Class

#End Region


#Region "ISimpleMailClient"
    Public Function GetNextMail() As String
        mnMessageCounter += 1

        ' Past the end the counter is still advanced, and Nothing signals that no more mail is
        ' left.
        If mnMessageCounter < mcolMessageList.Count Then
            Return GetMessage(mcolMessageList(mnMessageCounter))
        End If
        Return Nothing
    End Function

    Public Function GetMail(mailIndex As Integer) As String Implements ISimpleMailClient.GetMail
        ' The counter is set before the range check, so a later DeleteCurrentMail works on this
        ' index.
        mnMessageCounter = mailIndex
        If mailIndex < mcolMessageList.Count Then
            Return GetMessage(mcolMessageList(mailIndex))
        Else
            Throw New MimevelException("Keine weitere E-Mail vorhanden")
        End If
    End Function

    Public ReadOnly Property Count As Integer Implements ISimpleMailClient.Count
        Get
            Return mcolMessageList.Count
        End Get

    End Property
    Public Function GetCount() As Integer
        Return mcolMessageList.Count
    End Function
    Public Function GetList() As IEnumerable(Of Message)
        Return mcolMessageList
    End Function


    ''' <summary>Löscht die zuletzt geholte Nachricht</summary>
    Public Function DeleteCurrentMail() As Boolean
        ' Throws before any mail has been fetched, while the counter is still -1.
        If mnMessageCounter < 0 Then _
            Throw New MimevelException("Es ist keine E-Mail ausgewählt")

        If mnMessageCounter < mcolMessageList.Count Then
            DeleteMail(mnMessageCounter)
            Return True
        Else
            Throw New MimevelException("Es ist keine E-Mail ausgewählt")
        End If
    End Function

    Public Sub DeleteMail(mailIndex As Integer) Implements ISimpleMailClient.DeleteMail
        ' DELE uses the server message number at that index. The list itself is not changed, so
        ' later indexes keep pointing to the same messages.
        Send(Commands.Delete & mcolMessageList(mailIndex).mnID)
        If Not CheckResponse(GetResponse()) Then Throw New MimevelException("DeleteMail(" & mailIndex.ToString & "failed")
    End Sub


    Public Sub SetReadFlag(nMail As Integer) Implements ISimpleMailClient.SetReadFlag
        Throw New MimevelException("not implemented on POP3")
    End Sub


#End Region
End Class
