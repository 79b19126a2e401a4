' Builds, sends, stores and opens e-mails, and connects the application to a running Outlook.
' CreateMail turns caller strings, an optional alternate view and archive attachments into a
' System.Net.Mail message, taking recipient and subject values from tag markers inside the HTML
' view. SendMail converts that message to MimeKit and either queues it in the spooler or sends it
' through MailKit SMTP, logging in with NTLM, a password or an MSAL OAuth token. Further routines
' save a message as EML, open it in Outlook locally or over RDP, validate addresses and flatten
' HTML to text. clEmailMessage wraps a selected Outlook item: clOutlookAppHelper sets the shared
' CurrentOutlookEmail, and the SaveCurrent... methods archive its SaveList and then clear it.
Option Strict Off
Option Explicit On
Option Infer On

Imports System.Net.Mail
Imports eAgentur.Net.BankTools
Imports eAgentur.DMS
Imports System.Text
Imports HtmlAgilityPack
Imports Microsoft.Identity.Client
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports mimevel.common.Exceptions
Imports eAgentur.Net.Tools.Mailkit
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports clArchive = eAgentur.clArchive

Public Module mdEMail

  ''' <summary>
  ''' Created on first use by ClientApp and then kept for the life of the process, so every MSAL
  ''' call in this module shares one instance and its in-memory token cache. Silent acquisition can
  ''' only find tokens that were obtained earlier through this same instance.
  ''' </summary>
  Private moPublicClientApplication As PublicClientApplication = Nothing

  ''' <summary>
  ''' Erstellt ein E-Mail Objekt.
  ''' </summary>
  ''' <param name="strTo">Adresse des Empfängers</param>
  ''' <param name="strCC">Adresse des Empfängers einer Kopie</param>
  ''' <param name="strSubject">Betreff-Zeile</param>
  ''' <param name="strBody">Inhalt der E-Mail</param>
  ''' <param name="oAlternativeView">Gewünschte Darstellung der E-Mail (Normaler Text oder HTML-Format)</param>
  ''' <param name="arrAttachments">Dictionary von Dateien die angehangen werden sollen. Key is path, value is filename</param>
  Public Function CreateMail(ByVal strTo As String, ByVal strCC As String, ByVal strSubject As String,
                                     Optional ByVal strBody As String = "", Optional ByVal oAlternativeView As System.Net.Mail.AlternateView = Nothing,
                                     Optional ByVal arrAttachments As Dictionary(Of String, String) = Nothing
                                     ) As MailMessage
    ' Passes an empty sender, so CreateMail falls back to the From of the default SMTP setting.
    ' BCC and Message-ID stay unset, so a Message-ID is generated with the fallback host name
    ' because the empty sender holds no '@'.
    Return CreateMail(String.Empty, strTo, strCC, strSubject, strBody, oAlternativeView, arrAttachments)
  End Function

  ''' <summary>
  ''' Erstellt ein E-Mail Objekt.
  ''' </summary>
  ''' <param name="strFrom">Adresse des Absenders</param>
  ''' <param name="strTo">Adresse des Empfängers</param>
  ''' <param name="strCC">Adresse des Empfängers einer Kopie</param>
  ''' <param name="strSubject">Betreff-Zeile</param>
  ''' <param name="strBody">Inhalt der E-Mail</param>
  ''' <param name="oAlternativeView">Gewünschte Darstellung der E-Mail (Normaler Text oder HTML-Format)</param>
  ''' <param name="arrAttachments">Dictionary von Dateien die angehangen werden sollen. Key is path, value is filename</param>
  Public Function CreateMail(ByVal strFrom As String, ByVal strTo As String, ByVal strCC As String, ByVal strSubject As String,
                                     ByVal strBody As String, Optional ByVal oAlternativeView As System.Net.Mail.AlternateView = Nothing,
                                     Optional ByVal arrAttachments As Dictionary(Of String, String) = Nothing,
                                     Optional ByVal strBCC As String = Nothing, Optional ByVal strMessageID As String = Nothing) As MailMessage
    ' The order of steps matters. Recipients and subject found in the alternate view are applied
    ' first. The explicit strTo, strCC and strBCC only fill lists that are still empty after that.
    ' The environment prefix comes last, so it also lands on a subject taken from the view.
    Try
      ' The subject is first flattened to a single line and cut to 990 characters, before any tag
      ' in the view can replace it.
      Dim oMailMessage As New MailMessage

      ' Fix 56053: Begrenzung der Betreffgroesse, damit beim Transport keine Probleme auftreten
      oMailMessage.Subject = strSubject.Replace(vbCr, " ").Replace(vbLf, " ").Left(990)
      ' When no view is passed but the body text starts with <html (leading blanks and case
      ' ignored), the same text is also attached as a UTF-8 quoted-printable HTML alternate view.
      ' Body still receives the raw text.
      If oAlternativeView Is Nothing AndAlso mdToolsPrivate.Trim(strBody).StartsWith("<html", StringComparison.InvariantCultureIgnoreCase) Then
        Dim view As AlternateView = System.Net.Mail.AlternateView.CreateAlternateViewFromString(strBody, System.Text.Encoding.UTF8, "text/html")
        view.TransferEncoding = System.Net.Mime.TransferEncoding.QuotedPrintable
        oMailMessage.AlternateViews.Add(view)
      End If
      ' A new MailMessage is not HTML, so in practice this applies to every non-empty body without
      ' a caller-supplied view. Text that mdTools.IsWindows1252Encoding accepts is sent as
      ' Windows-1252, and anything else as UTF-8.
      If Not oMailMessage.IsBodyHtml AndAlso Not String.IsNullOrEmpty(mdToolsPrivate.Trim(strBody)) AndAlso oAlternativeView Is Nothing Then
        If mdTools.IsWindows1252Encoding(strBody) Then
          oMailMessage.BodyEncoding = Encoding.GetEncoding("Windows-1252")
        Else
          oMailMessage.BodyEncoding = Encoding.UTF8
        End If
      End If
      oMailMessage.Body = strBody

      ' Sender priority is the explicit strFrom first, then the From of the default SMTP setting.
      ' If both are empty the message has no From at this point, though a FROM tag in the view can
      ' still set one.
      If mdTools.IsNotEmpty(strFrom) Then
        oMailMessage.From = New MailAddress(strFrom)
      ElseIf mdTools.IsNotEmpty(mdGlobals.Settings.DBProps.GetDefaultSMTPSetting().From) Then
        oMailMessage.From = New MailAddress(mdGlobals.Settings.DBProps.GetDefaultSMTPSetting().From)
      End If


      ' Each key is an archive path and each value the display name. Paths that clArchiveStorage
      ' cannot find are skipped without an error. The MIME type comes from the path's extension,
      ' and the display name is put on both the content type and the attachment.
      If Not arrAttachments Is Nothing Then
        For Each att As KeyValuePair(Of String, String) In arrAttachments
          Dim strpath As String = att.Key
          Dim strfilename As String = att.Value
          If clArchiveStorage.Exists(strpath) Then
            Dim oCtype As New System.Net.Mime.ContentType(garveLin.DMS.clMimeDocument.GetMimeTypeFromFileExtension(System.IO.Path.GetExtension(strpath)))
            oCtype.Name = strfilename
            Dim oAttachment As New Attachment(clArchiveStorage.OpenArchiveFileStreamForReading(strpath, True), oCtype)
            oAttachment.Name = strfilename
            oMailMessage.Attachments.Add(oAttachment)
          End If
        Next
      End If

      ' If there is an Alternative View => take it as real body (see ticket #16095)
      If Not oAlternativeView Is Nothing Then
        Try
          ' An HTML view with an empty body gets a minimal UTF-8 body. An exception in this check
          ' is only logged, so the view is still added.
          If oAlternativeView.ContentType.MediaType.Equals("text/html") AndAlso String.IsNullOrEmpty(oMailMessage.Body) Then
            oMailMessage.Body = _T("", Nothing) ' To have a minimal body for later processing
            oMailMessage.BodyEncoding = Encoding.UTF8
          End If
        Catch ex As Exception
          mdLogger.LogException("mdEMail.CreateMail", ex)
        End Try
        oMailMessage.AlternateViews.Add(oAlternativeView)
        ' Fix Ticket 16095: StreamReader hat keinen AutoDetectEncoding. Ergo nehmen wir das Encoding wie es im ContentType steht...
        Dim buffer As Byte() = New Byte(CType(oAlternativeView.ContentStream.Length, Int32)) {}
        oAlternativeView.ContentStream.ReadExactly(buffer, 0, CInt(oAlternativeView.ContentStream.Length))
        oAlternativeView.ContentStream.Position = 0
        Dim strCharset As String = If(oAlternativeView.ContentType Is Nothing OrElse String.IsNullOrEmpty(oAlternativeView.ContentType.CharSet), "Windows-1252", oAlternativeView.ContentType.CharSet)
        Dim mailmessage_content As String = Encoding.GetEncoding(strCharset).GetString(buffer)
        ' Tag values are located in an HTML-decoded copy. Removal happens in the undecoded text,
        ' which is the text written back, so entity-encoded characters elsewhere in the view stay
        ' as they were.
        Dim mailmessage_content_decoded As String = System.Web.HttpUtility.HtmlDecode(mailmessage_content)

        Dim mailmessage_content_modif As String = Nothing

        ' Each tag marks a header value placed in the view's HTML; the value runs from just after
        ' the tag up to the next '<'. Every occurrence of each tag is processed, so several TO
        ' tags add several recipients, while FROM and SUBJECT keep the last value found.
        Dim arr_tags() As String = {">TO:", ">CC:", ">BCC:", ">FROM:", ">REPLYTO:", ">SUBJECT:"}

        For Each strTag As String In arr_tags
          Dim idx As Integer = 0
          Dim idx_end As Integer = 0

          While idx >= 0
            ' Searching from idx + 1 moves past the previous hit, so the first search for each tag
            ' starts at position 1.
            idx = mailmessage_content_decoded.IndexOf(strTag, idx + 1)

            If idx < 0 Then
              Exit While
            End If

            ' Example: the decoded text "<td>CC: X </td>" gives s = "X" after trimming. For the
            ' address tags, s is checked with CheckMailAddress, which throws FormatException when
            ' it is invalid, before it is added.
            Dim s As String = mailmessage_content_decoded.Substring(idx + strTag.Length, mailmessage_content_decoded.IndexOf("<"c, idx) - idx - strTag.Length)
            s = clStrUtil.Trim(s).Trim()

            If Not String.IsNullOrEmpty(s) Then
              Select Case strTag
                Case ">TO:"
                  CheckMailAddress(s)
                  oMailMessage.To.Add(s)
                Case ">CC:"
                  CheckMailAddress(s)
                  oMailMessage.CC.Add(s)
                Case ">BCC:"
                  CheckMailAddress(s)
                  oMailMessage.Bcc.Add(s)
                Case ">FROM:"
                  CheckMailAddress(s)
                  oMailMessage.From = New MailAddress(s)
                Case ">REPLYTO:"
                  CheckMailAddress(s)
                  oMailMessage.ReplyToList.Add(s)
                Case ">SUBJECT:"
                  oMailMessage.Subject = s
              End Select
            End If

            ' The same occurrence is then cut out of the undecoded text. The code keeps the '>'
            ' that starts the tag and resumes at the next '<', so "<p>TO:X</p>" becomes "<p></p>"
            ' and the tag and its value no longer appear in the sent view. idx_end is then shifted
            ' back to account for the shortened text.
            idx_end = mailmessage_content.IndexOf(strTag, idx_end)
            Dim content_idx As Integer = mailmessage_content.IndexOf("<"c, idx_end)

            If idx_end > 0 AndAlso mailmessage_content.IndexOf(strTag) > 0 Then
              mailmessage_content_modif = mailmessage_content.Left(idx_end + 1) & mailmessage_content.Substring(content_idx)
              mailmessage_content = mailmessage_content_modif
              idx_end = idx_end - (content_idx - idx_end)
            End If
          End While

        Next

        ' The text is written back only if at least one tag was removed and the view's stream is a
        ' writable MemoryStream. Otherwise the view keeps its original content, tags included. The
        ' new text is encoded with the same charset that was used to decode it.
        If mailmessage_content_modif IsNot Nothing AndAlso TypeOf oAlternativeView.ContentStream Is System.IO.MemoryStream AndAlso oAlternativeView.ContentStream.CanWrite Then
          ' Once again: content must be changed and set

          oAlternativeView.ContentStream.Position = 0

          Dim arrNewMhtml As Byte() = Encoding.GetEncoding(strCharset).GetBytes(mailmessage_content_modif)

          oAlternativeView.ContentStream.SetLength(0)
          oAlternativeView.ContentStream.Write(arrNewMhtml, 0, arrNewMhtml.Length)
          oAlternativeView.ContentStream.Position = 0

        End If
      End If

      'If no input script or HTML sets them, the To header should not be empty
      'This case is only for manually created mails
      If Not String.IsNullOrEmpty(strTo) AndAlso oMailMessage.To.Count = 0 Then
        CheckMailAddress(strTo.Replace(";", ","))
        oMailMessage.To.Add(strTo.Replace(";", ","))
      End If
      If Not String.IsNullOrEmpty(strCC) AndAlso oMailMessage.CC.Count = 0 Then
        CheckMailAddress(strCC.Replace(";", ","))
        oMailMessage.CC.Add(strCC.Replace(";", ","))
      End If
      If Not String.IsNullOrEmpty(strBCC) AndAlso oMailMessage.Bcc.Count = 0 Then
        CheckMailAddress(strBCC.Replace(";", ","))
        oMailMessage.Bcc.Add(strBCC.Replace(";", ","))
      End If

      If Not oMailMessage.Subject.StartsWith("="c) AndAlso mdTools.IsPlainAscii(oMailMessage.Subject) Then
        ' Post 24080: Umlaute im Betreff bleiben erhalten, wenn die Codierung auf UTF8 gestellt wird
        oMailMessage.SubjectEncoding = Encoding.UTF8
      End If

      ' A caller-supplied ID is wrapped in angle brackets when needed, so "abc" becomes "<abc>".
      ' Otherwise, if no Message-ID header exists yet, one is generated as "<GUID@host>". Here
      ' host is the part after the first '@' of strFrom, or the fixed fallback name when strFrom
      ' has no '@'. SaveAsEML relies on this header.
      If mdTools.IsNotEmpty(strMessageID) Then
        If Not strMessageID.StartsWith("<"c) Then
          strMessageID = "<" & strMessageID & ">"
        End If
        oMailMessage.Headers.Add("Message-ID", strMessageID)
      ElseIf mdTools.IsEmpty(oMailMessage.Headers("Message-ID")) Then
        Dim strHostName As String = "xpectomail"
        If strFrom.Contains("@") Then
          strHostName = strFrom.Split("@"c)(1)
        End If

        oMailMessage.Headers.Add("Message-ID", "<" & Guid.NewGuid.ToString() & "@" & strHostName & ">")
      End If

      ' This runs last, so the prefix also covers a subject taken from a SUBJECT tag. In DEV,
      ' "Angebot" becomes "[DEV] - Angebot"; other environments leave the subject unchanged.
      If mdGlobals.Settings.DBProps.Environment = mdPublicEnums.enEnvironmentType.DEV Then
        oMailMessage.Subject = "[DEV] - " & oMailMessage.Subject
      ElseIf mdGlobals.Settings.DBProps.Environment = mdPublicEnums.enEnvironmentType.STAGING Then
        oMailMessage.Subject = "[STAGING] - " & oMailMessage.Subject
      End If
      Return oMailMessage
    Catch ex As FormatException
      Throw
    Catch ex As Exception
      Throw New MimevelException("Das Erstellen der E-Mail an """ & strTo & """ hat nicht funktioniert!", ex)
    End Try
  End Function

  ''' <summary>
  ''' Converts the System.Net.Mail message to a MimeKit message using MimeKit's explicit conversion.
  ''' It then switches the name parameter of every attachment to RFC 2047 encoding, so non-ASCII
  ''' file names are encoded that way. A delay of Nothing is a zero TimeSpan.
  ''' bSendTroughSmtpDirectly is not passed, so the setting decides the delivery path.
  ''' </summary>
  Public Sub SendMail(ByVal oMail As MailMessage, Optional ByVal delay As TimeSpan = Nothing, Optional ByVal oPrintJob As clPrintJob = Nothing, Optional ByVal oUseSMTPSetting As clSettings.clSMTPSetting = Nothing)
    Dim oMimeMessage As MimeMessage = CType(oMail, MimeMessage)
    For Each att As MimeEntity In oMimeMessage.Attachments
      Dim param As Parameter = Nothing
      If att.ContentType.Parameters.TryGetValue("name", param) Then
        param.EncodingMethod = ParameterEncodingMethod.Rfc2047
      End If
    Next
    SendMail(oMimeMessage, delay, oPrintJob, oUseSMTPSetting:=oUseSMTPSetting)
  End Sub

  ''' <summary>
  ''' When bSendTroughSmtpDirectly is not given, the UseSpoolerToSendEMails setting decides: spooler
  ''' on means the mail is queued, spooler off means it is sent now. The debug flag
  ''' OVERRIDE_EMAIL_RECIPIENTS can drop the mail entirely with the value DISCARD, or redirect it to
  ''' other recipients.
  ''' </summary>
  Public Sub SendMail(ByVal oMail As MimeMessage, ByVal delay As TimeSpan, ByVal oPrintJob As clPrintJob, Optional ByVal bSendTroughSmtpDirectly As Boolean? = Nothing, Optional ByVal oUseSMTPSetting As clSettings.clSMTPSetting = Nothing)
    Try
      If Not bSendTroughSmtpDirectly.HasValue Then
        bSendTroughSmtpDirectly = Not mdGlobals.Settings.DBProps.UseSpoolerToSendEMails.Value
      End If

      Dim strOverrideRecipients As String = mdTools.GetDebugFlag("OVERRIDE_EMAIL_RECIPIENTS")
      If strOverrideRecipients = "DISCARD" Then
        Return
      End If
      If Not String.IsNullOrEmpty(strOverrideRecipients) Then
        strOverrideRecipients = strOverrideRecipients.Replace("%USERNAME%", mdGlobals.User.UserID.Split("\").Last).Replace("%USER.EMAIL%", mdGlobals.User.EMail)
        mdTracer.TraceInfo("Debugflags OVERRIDE_EMAIL_RECIPIENTS aktiv. Ersetze Original Empfänger """ & oMail.To.ToString() & """ durch " & strOverrideRecipients)
        oMail.To.Clear()
        oMail.Cc.Clear()
        oMail.Bcc.Clear()
        oMail.To.Add(MailboxAddress.Parse(strOverrideRecipients))
      End If

      ' Direct sending blocks inside SendEMailTroughSmtpServer until the SMTP dialogue ends. The
      ' spooler path only queues the message together with the print job and the delay.
      If bSendTroughSmtpDirectly.Value Then
        'Send the email directly over the SMTP server (not through the spooler)
        mdTools.ShowMessage("Versende E-Mail an """ & oMail.To.ToString() & """...")
        SendEMailTroughSmtpServer(oMail, oUseSMTPSetting)
      Else
        'Send the email through the spooling process
        mdTools.ShowMessage("Übergebe E-Mail an """ & oMail.To.ToString() & """ in den Spooler")
        clEMailSpooler.Instance.AddSpoolerPrintEntry(oMail, oPrintJob, delay)
      End If

    Catch ex As Exception
      ' Every failure, including one from the spooler, is wrapped with the full recipient list. Cc
      ' and Bcc entries appear in angle brackets, for example "X Cc: <Y>".
      Dim strMailTo As String = oMail.To.ToString()
      If oMail.Cc.Count > 0 Then
        strMailTo &= " Cc: " & String.Join(",", oMail.Cc.Select(Function(x) "<" + x.ToString() + ">"))
      End If
      If oMail.Bcc.Count > 0 Then
        strMailTo &= " Bcc: " & String.Join(",", oMail.Bcc.Select(Function(x) "<" + x.ToString() + ">"))
      End If
      Throw New MimevelException("Der Versand der E-Mail an [" & strMailTo & "] hat nicht funktioniert!", ex)
    End Try
  End Sub

  Friend Sub SendEMailTroughSmtpServer(oMail As MimeKit.MimeMessage, Optional oUseSMTPSetting As clSettings.clSMTPSetting = Nothing)
    ' An explicit setting wins. Otherwise the setting is looked up by the address of the first
    ' From mailbox, which throws if the message has no From or if its first entry is not a
    ' MailboxAddress.
    Dim oSMTPSetting As clSettings.clSMTPSetting = If(oUseSMTPSetting, clSettings.clSMTPSettings.GetSMTPSetting(DirectCast(oMail.From.First(), MailboxAddress).Address))


    ' The Server value is parsed into host, port and flags for TLS mode, certificate checks and
    ' OAuth2. A result of Nothing leads to the localized error below.
    Dim hostSpec As clServerHostWithParamsInfo = clFetchEMailHelper.ParseServerHostWithParams(oSMTPSetting?.Server)
    If hostSpec Is Nothing Then
      Throw New mdGlobals.clLocalizedException("Die E-Mail konnte nicht versendet werden. Die Einstellung SMTPServer ist leer oder konnte nicht geparsed werden")
    End If

    'if there is an always BCC address add it too
    If Not String.IsNullOrEmpty(mdGlobals.Settings.DBProps.AlwaysBCCTo.Value) Then
      oMail.Bcc.Add(MailboxAddress.Parse(mdGlobals.Settings.DBProps.AlwaysBCCTo.Value))
    End If

    ' Connect to the SMTP server with host, encryption and username and password and send
    SendAsync(oMail, hostSpec, oSMTPSetting).WaitWithEvents(-1)
  End Sub

  ''' <summary>
  ''' Built on first access with fixed client options (public cloud, multi-organisation audience,
  ''' native-client redirect) and reused afterwards through the module field.
  ''' </summary>
  Private ReadOnly Property ClientApp() As IPublicClientApplication
    Get
      If moPublicClientApplication Is Nothing Then
        Dim options As New PublicClientApplicationOptions()
        options.ClientId = "YOUR_AZURE_APP_CLIENT_ID"
        options.AzureCloudInstance = AzureCloudInstance.AzurePublic
        options.AadAuthorityAudience = AadAuthorityAudience.AzureAdMultipleOrgs
        options.RedirectUri = "https://login.microsoftonline.com/common/oauth2/nativeclient"
        moPublicClientApplication = PublicClientApplicationBuilder.CreateWithApplicationOptions(options).Build()
      End If

      Return moPublicClientApplication
    End Get
  End Property

  ''' <summary>
  ''' Tokens are tried in this order: a silent token from the cache, then username and password.
  ''' When the service asks for consent, an interactive sign-in runs, followed by another silent
  ''' call, and then the username and password attempt is repeated. The loop ends only with a
  ''' successful username and password token or with an exception.
  ''' </summary>
  Private Async Function AuthenticateSmtpThroughMsalAsync(oSmtp As MailKit.Net.Smtp.SmtpClient, strUserName As String, pwd As String) As Task
    Dim scopes = New String() {"offline_access", "https://outlook.office.com/SMTP.Send"}

    Dim authToken As Microsoft.Identity.Client.AuthenticationResult = Nothing
    Try
      ' Silent acquisition with the user name only
      authToken = Await ClientApp.AcquireTokenSilent(scopes, strUserName).ExecuteAsync()

    Catch ex As MsalUiRequiredException
      ' AcquireTokenSilent failed -> try username and password
    End Try

    If authToken Is Nothing Then
      Do
        Dim bRetry = False
        Try
          ' Preferred: No user interaction
          authToken = Await ClientApp.AcquireTokenByUsernamePassword(scopes, strUserName, pwd).ExecuteAsync()
          Exit Do
        Catch ex As MsalUiRequiredException
          ' Only invalid_grant classified as ConsentRequired leads to the interactive path. Every
          ' other UI-required case is rethrown to the caller.
          If ex.ErrorCode = "invalid_grant" AndAlso ex.Classification = UiRequiredExceptionClassification.ConsentRequired Then
            bRetry = True
          Else
            Throw
          End If
        End Try

        If bRetry Then
          ' Consent is required: let the user log in interactively, then try again
          authToken = Await ClientApp.AcquireTokenInteractive(scopes).ExecuteAsync()
          authToken = Await ClientApp.AcquireTokenSilent(scopes, authToken.Account).ExecuteAsync()
        End If
      Loop
    End If


    If authToken Is Nothing Then
      Throw New MimevelException("authToken is nothing")
    End If

    ' Exchange Online supports both the XOAUTH2 and the standard OAUTHBEARER SASL mechanisms
    Dim oSaslAuthMechanism As SaslMechanism
    ' The mechanism is chosen from what the server announced after connecting: OAUTHBEARER if it
    ' is listed, otherwise XOAUTH2 through SaslMechanismOAuth2. SendAsync has already made sure
    ' that one of them is offered.
    If oSmtp.AuthenticationMechanisms.Contains("OAUTHBEARER") Then
      ' Preferred version when using OAuth
      oSaslAuthMechanism = New SaslMechanismOAuthBearer(authToken.Account.Username, authToken.AccessToken)
    Else
      oSaslAuthMechanism = New SaslMechanismOAuth2(authToken.Account.Username, authToken.AccessToken)
    End If


    ' Now authenticate with OAuth
    Await oSmtp.AuthenticateAsync(oSaslAuthMechanism)

  End Function


  ''' <summary>
  ''' Returns Nothing when the username and password flow needs user interaction, or when it fails
  ''' with the listed service errors or a WS-Trust parsing error. Unknown-user and realm-discovery
  ''' client errors become an ArgumentException.
  ''' </summary>
  Private Async Function GetTokenForWebApiUsingUsernamePasswordAsync(scopes As IEnumerable(Of String), username As String, password As String) As Task(Of AuthenticationResult)
    Dim result As AuthenticationResult = Nothing

    Try
      result = Await ClientApp.AcquireTokenByUsernamePassword(scopes, username, password).ExecuteAsync()
    Catch exUiRequired As MsalUiRequiredException
      Console.WriteLine("Error: {0}", exUiRequired.Message)
    Catch exServiceFailure As MsalServiceException When exServiceFailure.ErrorCode = "invalid_request"
    Catch exServiceFailure As MsalServiceException When exServiceFailure.ErrorCode = "unauthorized_client"
    Catch exServiceFailure As MsalServiceException When exServiceFailure.ErrorCode = "invalid_client"
    Catch exMsalClientException As MsalClientException When exMsalClientException.ErrorCode = "unknown_user_type"
      Throw New ArgumentException("U/P: Wrong username", exMsalClientException)
    Catch exMsalClientException As MsalClientException When exMsalClientException.ErrorCode = "user_realm_discovery_failed"
      Throw New ArgumentException("U/P: Wrong username", exMsalClientException)
    Catch exMsalClientException As MsalClientException When exMsalClientException.ErrorCode = "unknown_user"
      Throw New ArgumentException("U/P: Wrong username", exMsalClientException)
    Catch exMsalClientException As MsalClientException When exMsalClientException.ErrorCode = "parsing_wstrust_response_failed"
    End Try

    Return result
  End Function


  ''' <summary>
  ''' Opens one MailKit connection per message, applies the TLS and certificate rules from hostSpec,
  ''' and authenticates according to the username in the setting. It then sends the message and
  ''' disposes the client. The protocol collector is created without auto flush, so its text is
  ''' traced only when sending fails.
  ''' </summary>
  Private Async Function SendAsync(oMail As MimeMessage, hostSpec As clServerHostWithParamsInfo, oSMTPSetting As clSettings.clSMTPSetting) As Task

    Dim logger = New clMailKitProtocolLogCollector(False)

    Using oSmtp = New MailKit.Net.Smtp.SmtpClient(logger)

      ' The flags are checked in a fixed order and each later one overrides the earlier ones:
      ' NoTLS beats SSL, which beats StartTLS. With no flag set, Auto lets MailKit choose by port.
      ' Example: StartTLS and SSL both set give SslOnConnect.
      Dim eSecurity As SecureSocketOptions = SecureSocketOptions.Auto
      If hostSpec.StartTLS Then
        eSecurity = SecureSocketOptions.StartTls
      End If
      If hostSpec.SSL Then
        eSecurity = SecureSocketOptions.SslOnConnect
      End If
      If hostSpec.NoTLS Then
        eSecurity = SecureSocketOptions.None
      End If

      ' Without NoCertCheck, a certificate passes when the system reports no policy errors, or
      ' when the SHA-256 hash that clCryptoAPI computes over the issuer name equals the fixed
      ' value. With NoCertCheck every certificate is accepted.
      If hostSpec.NoCertCheck Then
        oSmtp.ServerCertificateValidationCallback = Function() True
      Else
        ' Trust all valid certificates and the certificates of a single known issuer
        oSmtp.ServerCertificateValidationCallback = Function(sender, cert, chain, sslPolicy) (sslPolicy = SslPolicyErrors.None OrElse clCryptoAPI.CreateHashSHA256(cert.Issuer) = "45546D27960C59C2023A2DD3A6953B141A19037C5B71F9584DC46E89ABB36D61")
      End If
      If hostSpec.NoCertRevocationCheck Then
        oSmtp.CheckCertificateRevocation = False
      End If

      'if there is an always BCC address add it too
      If Not String.IsNullOrEmpty(mdGlobals.Settings.DBProps.AlwaysBCCTo.Value) Then
        oMail.Bcc.Add(MailboxAddress.Parse(mdGlobals.Settings.DBProps.AlwaysBCCTo.Value))
      End If

      ' ConnectAsync must come first, because the AuthenticationMechanisms checked below are
      ' filled only from the server's reply after connecting.
      Await oSmtp.ConnectAsync(hostSpec.Host, hostSpec.Port, eSecurity)

      ' An empty username means no authentication at all. The names auto, windows and ntlm, in any
      ' case, select NTLM. Any other name uses OAuth2 when hostSpec asks for it, and plain
      ' username and password otherwise.
      If Not String.IsNullOrEmpty(oSMTPSetting.Username) Then

        If (oSMTPSetting.Username.ToLower()).IsAnyOf("auto", "windows", "ntlm") Then
          oSmtp.Authenticate(New SaslMechanismNtlm()) ' Fix #1762: Use Integrated NTLM (if username is auto or windows or ntlm)
        Else

          ' OAuth is accepted only for the single host checked below. Connector hosts matched by
          ' their suffix, any other host, and a server that offers neither OAUTHBEARER nor XOAUTH2
          ' are all refused before any token is requested.
          If hostSpec.OAuth2 Then
            ' Authentication by OAuth

            If hostSpec.Host.EndsWith(".mail.protection.outlook.com") Then
              ' Post 23968: The Microsoft 365 connector hosts do not support OAuth
              Throw New mdGlobals.clLocalizedException("SMTP: OAUTHBEARER or OAUTH2 not possible with Microsoft company:  Verwenden Sie keine IP-Adresse für den Microsoft 365- oder Office 365-Server, da IP-Adressen nicht unterstützt werden. ")
            End If


            If Not hostSpec.Host.EqualsCI("smtp.office365.com") Then
              Throw New mdGlobals.clLocalizedException("SMTP: OAUTHBEARER or OAUTH2 is currently only available for Microsoft 365/Office 365/Exchange Online (host smtp.office365.com)")
            End If


            If (Not oSmtp.AuthenticationMechanisms.Contains("OAUTHBEARER")) AndAlso (Not oSmtp.AuthenticationMechanisms.Contains("XOAUTH2")) Then
              Throw New mdGlobals.clLocalizedException("Smtp-Server must support either OAUTHBEARER nor OAUTH2. Server reported supported auth mechanisms: " &
                                                       String.Join(", ", oSmtp.AuthenticationMechanisms))
            End If


            Await AuthenticateSmtpThroughMsalAsync(oSmtp, oSMTPSetting.Username, oSMTPSetting.Password).ConfigureAwait(True)

          Else

            ' Default: Authenticate with username and password
            Await oSmtp.AuthenticateAsync(New NetworkCredential(oSMTPSetting.Username, oSMTPSetting.Password))

          End If


        End If
      End If

      ' On failure the user sees the error text, the collector's log is traced as a warning, and
      ' the exception is rethrown so that SendMail wraps it with the recipient list.
      Try
        Await oSmtp.SendAsync(oMail)
      Catch ex As Exception
        ' Send failed: inform the user and log the protocol
        mdTools.ShowMessage($"Fehler beim E-Mail versand an ""{oMail.To.ToString()}"": {ex.Message}")
        mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Warning, "SMTP Send failed", logger.GetLog(), "")
        Throw
      End Try
    End Using
    ' Reached only after a successful send, once the client has been disposed.
    mdTools.ShowMessage("E-Mail an """ & oMail.To.ToString() & """ versandt.")
  End Function


  ''' <summary>
  ''' Base class for MailKit protocol loggers. Client and server lines go to the debug trace with
  ''' "&gt; " and "&lt; " prefixes. Subclasses supply DoLog and may override Dispose.
  ''' </summary>
  Private MustInherit Class clMailKitProtocolLoggerBase
    Implements IProtocolLogger

    Private Sub LogDebug(msg As String)
      System.Diagnostics.Trace.WriteLine(msg)
      mdTracer.TraceDebug(msg)
    End Sub

    Public Sub LogConnect(uri As Uri) Implements IProtocolLogger.LogConnect
      LogDebug("Connect to " + uri.ToString())
    End Sub

    Public Sub LogClient(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogClient
      ' Never write authentication secrets into the log
      If AuthenticationSecretDetector IsNot Nothing AndAlso AuthenticationSecretDetector.DetectSecrets(buffer, offset, count).Count > 0 Then
        LogDebug("> ********")
        Return
      End If
      ' The bytes are decoded as ASCII, so non-ASCII bytes appear as '?'.
      LogDebug("> " & Encoding.ASCII.GetString(buffer, offset, count))
    End Sub

    Public Sub LogServer(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogServer
      LogDebug("< " & Encoding.ASCII.GetString(buffer, offset, count))
    End Sub

    Public Property AuthenticationSecretDetector As IAuthenticationSecretDetector Implements IProtocolLogger.AuthenticationSecretDetector

    Public MustOverride Sub DoLog(ByVal msg As String)

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  ''' <summary>
  ''' Passes every DoLog message straight to the debug trace and to mdTracer at Debug level.
  ''' </summary>
  Private Class clMailKitProtocolLogger
    Inherits clMailKitProtocolLoggerBase

    Public Overrides Sub DoLog(msg As String)
      System.Diagnostics.Trace.WriteLine(msg)
      mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Debug, "SMTP-Log", msg, "")
    End Sub
  End Class

  ''' <summary>
  ''' Buffers DoLog messages in memory, one per line, so they can be fetched with GetLog. When
  ''' mbAutoFlush is set, Dispose also writes the buffer to the trace.
  ''' </summary>
  Private Class clMailKitProtocolLogCollector
    Inherits clMailKitProtocolLoggerBase
    Private msbLogBuilder As New StringBuilder(2048)

    Public Sub New(bAutoFlush As Boolean)
      mbAutoFlush = bAutoFlush
    End Sub

    Public ReadOnly Property mbAutoFlush As Boolean

    Public Overrides Sub DoLog(msg As String)
      msbLogBuilder.AppendLine(msg)
    End Sub

    Public Overrides Sub Dispose()
      If mbAutoFlush Then
        FlushLog()
      End If
      MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Returns everything buffered so far; the buffer is never cleared.
    ''' </summary>
    Public Function GetLog() As String
      Return msbLogBuilder.ToString
    End Function

    Private Sub FlushLog()
      System.Diagnostics.Trace.WriteLine(GetLog())
      mdTracer.Trace(Microsoft.Extensions.Logging.LogLevel.Debug, "SMTP-Log", GetLog(), "")
    End Sub
  End Class


  ''' <summary>
  ''' Converts the message to MimeKit and writes it into an archive stream. Commit may change the
  ''' name, and that committed name is returned, so callers must use the return value. Failures are
  ''' logged and rethrown unchanged.
  ''' </summary>
  Public Function SaveAsEML(ByVal oMail As MailMessage, ByVal strFileName As String) As String
    Try
      'For the Message-ID to be there it must have been set in the CreateMail() function
      Dim oMimeMessage As MimeMessage = CType(oMail, MimeMessage)

      Using str = clArchiveStorage.OpenArchiveFileStreamForWriting(strFileName, True)
        oMimeMessage.WriteTo(str)

        strFileName = clArchiveStorage.Commit(str, strFileName, True)
      End Using
      Return strFileName
    Catch ex As Exception
      mdLogger.LogException("mdEMail.SaveAsEML", ex)
      Throw
    End Try
  End Function

  ''' <summary>
  ''' AlwaysBCCTo is added to the message object itself, so the caller's MailMessage keeps that
  ''' extra Bcc afterwards. The RDP helper decides whether Outlook opens on the remote desktop
  ''' client or on this machine.
  ''' </summary>
  Public Sub OpenMailInOutlook(ByVal oMail As MailMessage)
    If Not String.IsNullOrEmpty(mdGlobals.Settings.DBProps.AlwaysBCCTo.Value) Then
      oMail.Bcc.Add(mdGlobals.Settings.DBProps.AlwaysBCCTo.Value)
    End If

    If clRDPClientHelper.ShouldOpenOnRDPClient("Outlook") Then
      OpenMailInOutlookOnTsClient(oMail)
    Else
      OpenMailInOutlookOnThisComputer(oMail)
    End If
  End Sub

  ''' <summary>
  ''' Under a progress window, the message is handed to a script method on the RDP client; the
  ''' window closes when the Using block ends.
  ''' </summary>
  Private Sub OpenMailInOutlookOnTsClient(oMail As MailMessage)
    Dim oDataBlock As clDataBlock = mdGlobals.MainForm.DataBlock

    Using (frmIndeterminatedProgress.ShowProgress(mdGlobals.GetMainForm()))
      clRDPClientHelper.ExecuteRDPScriptMethodOnClient(oDataBlock, "OpenMailInOutlookOnRemoteComputer", oMail)
    End Using

  End Sub

  ''' <summary>
  ''' Builds an Outlook item through late binding, which Option Strict Off allows, and displays it
  ''' without blocking. SentOnBehalfOfName is set only when the From address appears in
  ''' OutlookAllowedFromAddresses, which is split at ';' or ',' and compared ignoring case.
  ''' </summary>
  Private Sub OpenMailInOutlookOnThisComputer(oMail As MailMessage)
    ' Create a new mail item (0 = olMailItem) and open it inside a new window
    Dim oMailItem As Object = CreateObject("Outlook.Application").CreateItem(0)

    ' Fix ticket #15978: Im OutlookMail ist immer der erste Empfänger aufgeführt. Um dem vorzubeugen schreiben wir vorher den To-Kopf neu:
    If Not oMail.From Is Nothing AndAlso Not String.IsNullOrEmpty(oMail.From.Address) AndAlso
      Array.FindIndex(mdGlobals.Settings.DBProps.OutlookAllowedFromAddresses.Value.Split(";"c, ","c), Function(item) item.Equals(oMail.From.Address, StringComparison.CurrentCultureIgnoreCase)) > -1 Then
      oMailItem.SentOnBehalfOfName = oMail.From.Address
    End If

    ' Commas between addresses become the current culture's list separator, so Outlook splits the
    ' recipients with its own separator.
    oMailItem.To = oMail.To.ToString().Replace(",", System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)
    oMailItem.CC = oMail.CC.ToString().Replace(",", System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)
    oMailItem.BCC = oMail.Bcc.ToString().Replace(",", System.Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)
    oMailItem.Body = oMail.Body
    oMailItem.Subject = oMail.Subject

    Dim att = oMailItem.Attachments

    ' Temporary folder for the files handed to Outlook. Each file is deleted right after
    ' Attachments.Add, and the folder itself is removed in Finally.
    Dim strTempFolder As String = mdTemporaryFiles.GetTemporaryFileName("Folder", True, "", "").BuildUp()
    System.IO.Directory.CreateDirectory(strTempFolder)

    Try
      Dim count As Integer = 1
      'FixBug#3272: Wenn eine Mail als Preview ohne Text und nur mit Anlagen vorhanden ist wird diese nicht angehangen
      If oMail.AlternateViews.Count > 0 Then
        Dim view As System.Net.Mail.AlternateView = oMail.AlternateViews(0)
        oMailItem.BodyFormat = 2 'olFormatHTML

        ' Ticket #16095
        Dim buffer As Byte() = New Byte(CType(view.ContentStream.Length, Int32)) {}
        view.ContentStream.Position = 0
        view.ContentStream.ReadExactly(buffer, 0, CInt(view.ContentStream.Length))
        view.ContentStream.Position = 0
        Dim strCharset As String = "Windows-1252"
        If Not view.ContentType Is Nothing AndAlso Not view.ContentType.CharSet Is Nothing Then
          strCharset = view.ContentType.CharSet
        End If
        Dim mailmessage_content As String = Encoding.GetEncoding(strCharset).GetString(buffer)

        ' Inline resources are attached with their content ID as display name, one temp file per
        ' linked resource named after the cleaned-up content ID. count numbers the positions
        ' across both inline resources and ordinary attachments.
        For Each linkedres As LinkedResource In view.LinkedResources
          Dim cid As String = linkedres.ContentId
          Dim strInlineFile As String = strTempFolder & System.IO.Path.DirectorySeparatorChar & mdTools.FixFilename(cid)
          Global.mimevel.common.mdCommonTools.WriteBinaryFile(strInlineFile, linkedres.ContentStream)
          If mdTools.FileExist(strInlineFile) Then
            att.Add(strInlineFile, Nothing, count, cid)
            count += 1
            System.IO.File.Delete(strInlineFile)
          End If
        Next

        oMailItem.HTMLBody = mailmessage_content

      End If
      ' Ordinary attachments use their Name for both the temp file and the display name. A file
      ' that could not be written is skipped.
      For Each imAttachment As Attachment In oMail.Attachments
        Dim filename As String = imAttachment.Name

        Dim strAttachmentTempFile As String = strTempFolder & System.IO.Path.DirectorySeparatorChar & mdTools.FixFilename(filename)
        Global.mimevel.common.mdCommonTools.WriteBinaryFile(strAttachmentTempFile, imAttachment.ContentStream)

        If mdTools.FileExist(strAttachmentTempFile) Then

          att.Add(strAttachmentTempFile, Nothing, count, filename)
          count += 1
          System.IO.File.Delete(strAttachmentTempFile)
        End If
      Next

      oMailItem.Display(False)


    Catch ex As Exception
      mdTools.ShowError(ex, Nothing, True)
    Finally
      'The COM objects of Outlook are released after use
      Do While (System.Runtime.InteropServices.Marshal.ReleaseComObject(oMailItem) > 0)
      Loop
      If mdTools.DirExist(strTempFolder) Then
        System.IO.Directory.Delete(strTempFolder)
      End If
      oMailItem = Nothing
      GC.Collect()
      GC.WaitForPendingFinalizers()
    End Try
  End Sub

  ''' <summary>
  ''' Returns False for empty input or any exception. Otherwise the string, which may be a
  ''' comma-separated list, has been parsed as addresses.
  ''' </summary>
  Public Function IsValidEMailAddress(ByVal strEMail As String) As Boolean
    Try
      If mdTools.IsEmpty(strEMail) Then Return False
      CheckMailAddress(strEMail)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Parses the input through a throwaway MailAddressCollection, which accepts comma-separated
  ''' lists. A FormatException is rethrown as a new FormatException carrying a German user message,
  ''' with the original as inner exception; CreateMail lets this type through unwrapped.
  ''' </summary>
  Private Sub CheckMailAddress(recipientEMail As String)
    Try
      Dim testAddress As New System.Net.Mail.MailAddressCollection
      testAddress.Add(recipientEMail)
    Catch ex As System.FormatException
      Throw New FormatException("Die E-Mail an '" & recipientEMail & "' konnte nicht erstellt werden!" & vbCrLf &
                                "Mindestens eine Empfängeradresse hat ein ungültiges Format", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Walks all descendants of the first body element, or of the whole document if there is none, in
  ''' document order. table, tr, div, br and p start a new line unless the text already ends with
  ''' one. img inserts "[Bild]" on its own line. Text outside script and style is decoded and
  ''' followed by a space. Example: "&lt;p&gt;Hallo&lt;/p&gt;&lt;p&gt;Welt&lt;/p&gt;" yields "Hallo
  ''' ", then a CRLF, then "Welt ".
  ''' </summary>
  Public Function HtmlToText(ByVal strHtml As String) As String
    Dim doc As New HtmlAgilityPack.HtmlDocument()
    doc.LoadHtml(strHtml)
    Dim sb As New StringBuilder()
    Dim texts = If(doc.DocumentNode.Descendants("body").FirstOrDefault(), doc.DocumentNode).Descendants()

    For Each node As HtmlNode In texts
      If node.Name.IsAnyOf({"table", "tr", "div", "br", "p"}) Then
        If sb.Length > 0 AndAlso Not sb(sb.Length - 1) = vbLf Then
          sb.Append(vbCrLf)
        End If
      ElseIf node.Name.IsAnyOf({"img"}) Then
        sb.AppendLine.Append("[Bild]").AppendLine()
      ElseIf node.NodeType = HtmlNodeType.Text AndAlso Not node.ParentNode.Name = "script" AndAlso Not node.ParentNode.Name = "style" Then
        ' CRLF pairs become spaces and each double space becomes one in a single pass, so four
        ' spaces turn into two. Nodes that are whitespace only are dropped.
        Dim strText As String = node.InnerText.Replace(vbCrLf, " ").Replace("  ", " ")
        If Not String.IsNullOrWhiteSpace(strText) Then
          strText = System.Net.WebUtility.HtmlDecode(strText.Trim())
          sb.Append(strText).Append(" "c)
        End If
      End If
    Next

    Return sb.ToString()
  End Function

  ''' <summary>
  ''' Regex-based variant. It drops everything before the first "&lt;body" and decodes entities. It
  ''' then collapses runs of non-word characters between a '&gt;' and the next '&lt;', turns br tags
  ''' into newlines, and finally strips every remaining tag.
  ''' </summary>
  Public Function HtmlToTextOld(ByVal strHtml As String) As String
    ' Everything before the body is removed

    Dim HTMLBodyStartIdx = mdTools.Max(0, strHtml.IndexOf("<body", StringComparison.InvariantCultureIgnoreCase))
    strHtml = strHtml.Substring(HTMLBodyStartIdx)

    Dim brRegExp As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("<(br|BR)\s{0,1}\/{0,1}>", System.Text.RegularExpressions.RegexOptions.Multiline)
    Dim italicRegExp As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("<[^>]*(>|$)", System.Text.RegularExpressions.RegexOptions.Multiline)
    Dim whiteSpaceRegExp As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(>|$)(\W|\n|\r)+<", System.Text.RegularExpressions.RegexOptions.Multiline)
    Dim strOutput As String


    ' Replace special characters like &, <, >, " etc.
    strOutput = System.Net.WebUtility.HtmlDecode(strHtml)
    ' Remove extra whitespace between HTML tags
    strOutput = whiteSpaceRegExp.Replace(strOutput, "><")

    ' Replace <br /> with line breaks
    strOutput = brRegExp.Replace(strOutput, System.Environment.NewLine)

    ' Strip formatting
    strOutput = italicRegExp.Replace(strOutput, String.Empty)

    Return strOutput
  End Function

  ''' <summary>
  ''' Extracts email attachments from a *.msg or *.eml file
  ''' </summary>
  ''' <param name="strFilePath">Path to either an MSG or an EML file</param>
  ''' <returns>Dictionary of attachments, where key is file name and value is file content </returns>
  ''' <remarks></remarks>
  Public Function ExtractEMailAttachments(ByVal strFilePath As String) As Dictionary(Of String, Byte())

    ' The whole file is loaded into memory. The format is chosen by extension alone, ignoring
    ' case; any other extension returns an empty dictionary.
    Dim dictAttachmentsByName As New Dictionary(Of String, Byte())
    Dim ms As New System.IO.MemoryStream(clArchiveStorage.ReadAllBytes(strFilePath))

    If strFilePath.ToLower.EndsWith(".msg") Then

      Dim oMessage As New OutlookStorage.Message(ms)

      For Each omAttachment As OutlookStorage.Message.Attachment In oMessage.Attachments
        '2017: avoid twice file name
        Dim file_name As String = omAttachment.Filename
        Dim cnt As Integer = 1
        ' Duplicate names get a counter placed before the extension taken from clFileName. A
        ' second name that splits into base B and extension E becomes B_1.E, a third B_2.E; names
        ' without an extension get "_1", "_2" appended.
        While dictAttachmentsByName.ContainsKey(file_name)
          Dim f As New clFileName(omAttachment.Filename) 'Only needed to split

          If mdTools.IsNotEmpty(f.Extension) Then
            file_name = f.FileName & "_" & cnt & If(mdTools.IsNotEmpty(f.Extension), "." & f.Extension, "")
          Else
            file_name = omAttachment.Filename & "_" & cnt
          End If

          cnt += 1
        End While
        dictAttachmentsByName.Add(file_name, omAttachment.Data)

      Next

    ElseIf strFilePath.ToLower.EndsWith(".eml") Then

      Dim omEml As New garveLin.DMS.clMimeDocument
      omEml.LoadMHT(ms)
      Dim intSize = omEml.PartCount - 1
      For i = 0 To intSize
        Dim oPart = omEml.GetPart(i)
        If TypeOf (oPart) Is Attachment Then
          Using msNew As New System.IO.MemoryStream()
            DirectCast(oPart, Attachment).ContentStream.CopyTo(msNew)
            ' Surrounding double quotes are trimmed from the attachment name before it is used as
            ' the key. The same duplicate numbering as for MSG files applies, through search_name.
            Dim file_name As String = DirectCast(oPart, Attachment).Name.TrimEnd(Chr(34)).TrimStart(Chr(34)) 'So geht er nicht verloren
            ' Fix (ticket #16560)
            Dim search_name As String = file_name
            Dim cnt As Integer = 1
            While dictAttachmentsByName.ContainsKey(search_name)
              Dim f As New clFileName(file_name)

              If mdTools.IsNotEmpty(f.Extension) Then
                search_name = f.FileName & "_" & cnt & If(mdTools.IsNotEmpty(f.Extension), "." & f.Extension, "")
              Else
                search_name = file_name & "_" & cnt
              End If
              cnt += 1
            End While

            dictAttachmentsByName.Add(search_name, msNew.ToArray())

            ' The part's stream is rewound after copying, so the clMimeDocument part can be read
            ' again.
            If DirectCast(oPart, Attachment).ContentStream.Position <> 0 Then
              DirectCast(oPart, Attachment).ContentStream.Position = 0
            End If
          End Using
        End If
      Next

    End If

    Return dictAttachmentsByName
  End Function

#Region " Managed EMail from Outlook: clEmailMessage "

  ''' <summary>
  ''' Die Klasse fasst die Daten zu einer im Outlook geöffneten EMail zusammen
  ''' </summary>
  ''' <remarks></remarks>
  Public Class clEmailMessage
    ''' <summary>
    ''' The late-bound Outlook mail item. All properties below read from it on each access, except
    ''' Attachments, which is cached.
    ''' </summary>
    Friend moOutlookMessage As Object
    Private moListAttachments As List(Of System.Net.Mail.Attachment)

    ''' <summary>
    ''' Entries chosen for archiving: the first entry is stored as the main file and every later one
    ''' as an attachment file. clOutlookAppHelper fills it, and it must be set before the Save...
    ''' methods run.
    ''' </summary>
    Friend SaveList As List(Of frmSelectOutlookEmailAttachments.Entry)

    ''' <summary>
    ''' Holds the mail last picked in Outlook between selection and saving. SaveCurrentOutlookEmail
    ''' and SaveCurrentOutlookEmailToTarget clear it after use, and ClearCurrentOutlookEmail drops
    ''' it without saving.
    ''' </summary>
    Friend Shared CurrentOutlookEmail As clEmailMessage = Nothing

    Friend Sub New(ByVal oOutlookMessage As Object)
      moOutlookMessage = oOutlookMessage
    End Sub

    Public ReadOnly Property From As String
      Get
        Return MakeEMailAddress(moOutlookMessage.Sender)
      End Get
    End Property

    Public ReadOnly Property [To] As String
      Get
        ' Only the first recipient is returned; Outlook collections start at index 1.
        Dim oRecipients As Object = moOutlookMessage.Recipients
        Return MakeEMailAddress(oRecipients.Item(1))
      End Get
    End Property

    ''' <summary>
    ''' Exchange-internal addresses, which start with "/O" and have type EX or 1, are replaced by
    ''' the value of the MAPI property read through PropertyAccessor. Other addresses are returned
    ''' as given.
    ''' </summary>
    Private Function MakeEMailAddress(oAddress As Object) As String
      Dim strAddress As String = MakeText(oAddress.Address)
      If strAddress.StartsWithCI("/O") AndAlso CStr(oAddress.Type).IsAnyOf("EX", "1") Then ' Achtung: 1 = exchange
        'Fix: #15126 Online Nutzer können ihre Outlook E-Mails nicht hochladen
        'Quelle: https://stackoverflow.com/questions/28081192/get-smtp-email-address-from-mailitem-object
        strAddress = MakeText(oAddress.Name)
        strAddress = MakeText(oAddress.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E"))
      End If
      Return strAddress
    End Function

    Public ReadOnly Property Subject As String
      Get
        Return MakeText(moOutlookMessage.Subject)
      End Get
    End Property

    Public ReadOnly Property Body As String
      Get
        Return MakeText(moOutlookMessage.Body)
      End Get
    End Property

    Public ReadOnly Property HtmlBody As String
      Get
        Return MakeText(moOutlookMessage.HtmlBody)
      End Get
    End Property

    Public ReadOnly Property CreationDate As Date
      Get
        Return ShiftDate(moOutlookMessage.CreationTime, 0)
      End Get
    End Property

    ''' <summary>
    ''' Built once on first access and then cached. Each Outlook attachment is saved to a random
    ''' temp file and wrapped as an application/octet-stream Attachment. Missing names fall back by
    ''' index, so item 2 gets "Anhang 2" and "Anhang2.jpg". A failing attachment is logged and
    ''' skipped, so the list can be shorter than Outlook's count.
    ''' </summary>
    Public ReadOnly Property Attachments As List(Of System.Net.Mail.Attachment)
      Get
        If Not moListAttachments Is Nothing Then Return moListAttachments

        moListAttachments = New List(Of Attachment)
        Try
          Dim oAttachments As Object = moOutlookMessage.Attachments
          Dim intCount As Integer = MakeInt(oAttachments.Count)
          For i = 1 To intCount
            Try
              Dim oAttachment As Object = oAttachments.Item(i)
              Dim strDisplayName As String
              Dim strFileName As String
              Try
                strDisplayName = MakeText(oAttachment.DisplayName)
              Catch ex As Exception
                strDisplayName = "Anhang " & i
              End Try
              Try
                strFileName = MakeText(oAttachment.FileName)
              Catch ex As Exception
                strFileName = "Anhang" & i & ".jpg"
              End Try
              Dim strFilePath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetRandomFileName)
              oAttachment.SaveAsFile(strFilePath)

              Dim oMailAttachment As Attachment = New Attachment(strFilePath, "application/octet-stream")
              oMailAttachment.Name = strDisplayName
              oMailAttachment.ContentDisposition.FileName = strFileName

              moListAttachments.Add(oMailAttachment)
            Catch ex As Exception
              mdLogger.LogException("clEmailMessage.Attachments (for i)", ex)
            End Try
          Next
        Catch ex As Exception
          mdLogger.LogException("clEmailMessage.Attachments (OutlookMessage.Attachments)", ex)
        End Try

        Return moListAttachments
      End Get
    End Property

    ''' <summary>
    ''' Speichert die E-Mail als MSG oder EML Datei ab
    ''' </summary>
    ''' <param name="fileName">
    ''' Ganzer Pfad des Zielfiles. Passt die Extension an, 
    ''' wenn sie nicht passt und stellt so sicher, dass der Inhalt mit der Extension übereinstimmt
    ''' </param>
    ''' <remarks></remarks>
    Public Sub Save(ByRef fileName As String)
      ' The item is saved to a temp file with the target's extension and then copied into the
      ' archive. .msg, .htm/.html, .rtf and .mht/.mhtml pick the matching save type, .eml is
      ' assembled from MIME data, and any other extension is saved as Unicode MSG.
      Dim tempFilePath As String = (New mdTools.clTemporaryFile(System.IO.Path.GetExtension(fileName), False)).Path
      Dim olSaveType As OlSaveAsType = OlSaveAsType.olMSGUnicode
      Dim strExtension As String = System.IO.Path.GetExtension(fileName).ToLower
      Select Case strExtension
        Case ".msg" : olSaveType = OlSaveAsType.olMSGUnicode
        Case ".htm", ".html" : olSaveType = OlSaveAsType.olHTML
        Case ".rtf" : olSaveType = OlSaveAsType.olRTF
        Case ".mht", ".mhtml" : olSaveType = OlSaveAsType.olMHTML
      End Select

      ' For EML, the MIME skeleton property is read as ASCII text. A multipart skeleton has its
      ' parts filled in by clMimeDocumentMerger. A single-part skeleton just gets the plain-text
      ' or HTML body appended after a line break, depending on its media type.
      If strExtension = ".eml" Then

        Dim pap As Object = moOutlookMessage.PropertyAccessor
        Try
          Dim mimeSrc As Byte() = pap.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x64F00102") 'PidTagMimeSkeleton
          Try
            Dim str As String = Encoding.ASCII.GetString(mimeSrc)

            Dim mimeDoc As clMimeDocument = New clMimeDocument(str, 0)
            Dim contentType = New System.Net.Mime.ContentType(mimeDoc.Headers("Content-Type"))
            Dim finalContents As String

            If contentType.MediaType.StartsWithCI("multipart/") Then
              Dim boundary = "--" + contentType.Boundary
              finalContents = clMimeDocumentMerger.MergeMimeSkeleton(moOutlookMessage, boundary, str)
            Else
              Dim body As String
              If contentType.MediaType.StartsWith("text/plain") Then
                body = CStr(moOutlookMessage.Body)
              Else
                ' assume HTML or something
                body = CStr(moOutlookMessage.HTMLBody)
              End If
              finalContents = str + vbCrLf + body
            End If

            System.IO.File.AppendAllText(tempFilePath, finalContents)
          Catch ex As Exception
            ShowError(ex, Nothing, True)
          End Try

        Catch ex As Exception
          ' Fallback without MIME skeleton: Transport headers plus the content of the message saved as MHTML
          Dim strTransportMessageHeaders As String = MakeText(pap.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x007D001E")) 'PR_TRANSPORT_MESSAGE_HEADERS
          ' If the skeleton cannot be read, the file is built from the transport headers plus the
          ' body of an MHTML save of the item. The header's Content-Type lines are replaced by the
          ' MHTML's own Content-Type, which is its second line.
          Dim strMhtmlFile As String = mdTemporaryFiles.GetTemporaryFileName("txt", True, "", "").BuildUp()
          moOutlookMessage.SaveAs(strMhtmlFile, OlSaveAsType.olMHTML)

          Dim tmp As String = System.IO.File.ReadAllText(strMhtmlFile, Encoding.Default)
          System.IO.File.Delete(strMhtmlFile)
          Dim arrTmp As String() = tmp.Split(vbCrLf)

          ' When the second line is a Content-Type header with a boundary, the MHTML body starts
          ' at the first boundary line found from index 3 on; otherwise it starts at index 4.
          ' Example: boundary="B" makes the code skip ahead to the first line starting with "--B".
          Dim intStartIdx As Integer = 3
          Dim strOrigContentType = arrTmp(1)
          If arrTmp(1).StartsWith("Content-Type:") Then
            Dim strBoundary As String = "--" & arrTmp(1).Substring(arrTmp(1).IndexOf("boundary=") + 10).Trim(""""c)
            While intStartIdx < arrTmp.Length - 1 AndAlso Not arrTmp(intStartIdx).StartsWith(strBoundary)
              intStartIdx += 1
            End While
          Else
            ' Post 23913
            intStartIdx = 4
          End If
          Dim arrBody As String() = strTransportMessageHeaders.Split(vbCrLf)
          'The content type of the transport headers is replaced by the one of the saved content
          Dim base64attachment As Boolean = False
          For i As Integer = 0 To arrBody.Length - 1
            If arrBody(i).StartsWithCI("Content-Type:") Then
              arrBody(i) = strOrigContentType
              If arrBody(i) = "Content-Type: application/ms-tnef; name=""winmail.dat""" Then base64attachment = True
            ElseIf base64attachment AndAlso arrBody(i).StartsWithCI("Content-Transfer-Encoding") AndAlso arrBody(i) = "binary" Then
              ' Post 23765: keep the original transfer encoding only as information
              arrBody(i) = "X-Original-" & arrBody(i)
            End If
          Next
          ' The headers are written first and the MHTML lines from intStartIdx are appended, so
          ' the saved content follows the header block directly.
          System.IO.File.WriteAllLines(tempFilePath, arrBody)
          System.IO.File.AppendAllLines(tempFilePath, arrTmp.Skip(intStartIdx))
        End Try


      Else
        moOutlookMessage.SaveAs(tempFilePath, olSaveType)
      End If
      ' The archive may return a different name, which goes back to the caller through the ByRef
      ' parameter.
      fileName = clArchiveStorage.WriteAllBytes(fileName, System.IO.File.ReadAllBytes(tempFilePath))
      mdAutoUpdate.TryKill(tempFilePath, 3)
    End Sub

    ''' <summary>
    ''' Archives SaveList against an event. Without central events, and when the event is not in
    ''' table 7K, the files go into archive rows of the event's table; otherwise they go into clFile
    ''' records of a clEvent_New. In both cases entry 0 fills the main record and later entries
    ''' become new records named "E-Mail-Anhang_&lt;index&gt;". bSaveImmediately decides whether
    ''' they are saved now or left for the caller.
    ''' </summary>
    Public Sub SaveEventWithSubEvents(oDataBlock As clDataBlock, oEventID As clRowIdentifier, Optional bSaveImmediately As Boolean = False, Optional oEventReference As clEventReference = Nothing, Optional strDMSType As String = Nothing)
      If Not Me.SaveList Is Nothing AndAlso Me.SaveList.Count > 0 Then
        'Archiving the main eMail
        'Adding all other files attached with the main eMail to the main eMail event
        Dim blnHasMainEmail As Boolean = False

        If Not mdGlobals.Settings.DBProps.UseCentralEvents.Value AndAlso oEventID.TableID <> "7K" Then ' Fallback: Historisches Verhalten

          Dim oArchive As New clArchive(oDataBlock, oEventID)
          Dim archiveConfig As clArchive.clArchiveConfig = oArchive.Config
          Dim mainEventRow As clRowData = oDataBlock.GetRow(oEventID, False, False)
          For iEntry As Integer = 0 To SaveList.Count - 1
            Dim oEntry As frmSelectOutlookEmailAttachments.Entry = SaveList(iEntry)
            Dim blnIsMain As Boolean = TypeOf (oEntry.Item) Is clEmailMessage
            ' When entry 0 is the mail it is named "E-Mail_<barcode>_<subject>", otherwise "Anhang
            ' <barcode><name>", with invalid characters replaced by '_'. Later entries are named
            ' by index instead.
            Dim strArchivePath As String = mdGlobals.MakeValidArchiveFileName(If(blnIsMain, "E-Mail_" & oArchive.DMSBarCodeKey & "_" & Subject, "Anhang " & oArchive.DMSBarCodeKey & System.IO.Path.GetFileNameWithoutExtension(oEntry.Name)), "_"c)

            If iEntry = 0 Then
              If blnIsMain Then blnHasMainEmail = True

              Dim strArchivedFile As String = oArchive.GetFileName(strArchivePath, System.IO.Path.GetExtension(oEntry.FileName))
              oEntry.Save(strArchivedFile)


              mainEventRow.SetFieldData(archiveConfig.FileFieldID, mdTools.MakeArchivePath(strArchivedFile), False)
              If mdTools.IsNotEmpty(strDMSType) Then
                mainEventRow.SetFieldData(archiveConfig.DMSTypFieldID, strDMSType, False)
              End If

              If bSaveImmediately Then mainEventRow.Save(oDataBlock, Nothing, Nothing)
            Else
              'alle Files anfügen
              Dim strNewID As String = clCounter.GetInstance.CounterValue(oDataBlock, archiveConfig.ArchiveTable.TableID)
              Dim rowToAttach As clRowData = mainEventRow.CloneForAddNew(strNewID)
              Dim strArchivedFile As String = oArchive.GetFileName("E-Mail-Anhang_" & MakeText(iEntry), System.IO.Path.GetExtension(oEntry.FileName))
              oEntry.Save(strArchivedFile)

              rowToAttach.SetFieldData(archiveConfig.SubjectFieldID, "E-Mail-Anhang " & oEntry.FileName & " " & rowToAttach.FieldData(archiveConfig.SubjectFieldID, Nothing).ValueString, False)
              rowToAttach.SetFieldData(archiveConfig.FileFieldID, mdTools.MakeArchivePath(strArchivedFile), False)

              ' Source references to the main event are set only when entry 0 was the mail itself
              ' rather than an attachment.
              If blnHasMainEmail Then
                'Die Referenzen für die Anlage und den Kopf hinzufügen
                rowToAttach.SetFieldData(archiveConfig.SourceIDFieldID, oEventID.Key, False)
                rowToAttach.SetFieldData(archiveConfig.SourceOwnerFieldID, oEventID.Owner, False)
                rowToAttach.SetFieldData(archiveConfig.SourceTableFieldID, oEventID.TableID, False)
              End If


              If bSaveImmediately Then
                rowToAttach.Save(oDataBlock, Nothing, Nothing)
              Else
                'Attach the attachment to the main event
                mainEventRow.SubRows.Add(rowToAttach)
              End If

            End If
          Next
          Return
        End If

        ' An existing event reference is reused; otherwise the event is loaded from oEventID. The
        ' main file must be a non-obsolete clFile whose File equals the e-mail file constant; if
        ' none exists, an exception is thrown before anything is saved.
        Dim oEvent As clEvent_New = If(oEventReference IsNot Nothing,
                                       oEventReference.Event,
                                       New clEvent_New(oDataBlock, oDataBlock.GetRow(oEventID, False, False)))

        Dim mainEvent As clFile = oEvent.Files.Find(Function(oFile As clFile) oFile.File.Equals(clArchive.cstrFilenameEMail) AndAlso Not oFile.Obsolete)
        If mainEvent Is Nothing Then Throw New MimevelException("Keine Filedatensatz mit der Konstanten <<E-Mail>> dabei, bei dem die Email hinterlegt werden soll.")


        For iEntry As Integer = 0 To SaveList.Count - 1
          Dim oEntry As frmSelectOutlookEmailAttachments.Entry = SaveList(iEntry)
          Dim blnIsMain As Boolean = TypeOf (oEntry.Item) Is clEmailMessage
          Dim strArchivePath As String = mdGlobals.MakeValidArchiveFileName(If(blnIsMain, "E-Mail_" & mainEvent.DMSBarCodeKey & "_" & Subject, "Anhang " & mainEvent.DMSBarCodeKey & System.IO.Path.GetFileNameWithoutExtension(oEntry.Name)), "_"c)

          If iEntry = 0 Then
            If blnIsMain Then blnHasMainEmail = True

            Dim strArchivedFile As String = mainEvent.GetFileName(strArchivePath, System.IO.Path.GetExtension(oEntry.FileName))
            oEntry.Save(strArchivedFile)

            ' The DMS type defaults to "E-Mail" for the main file and "E-Mail Anhang" for
            ' attachments, unless strDMSType overrides both. File sizes are read back from the
            ' archive after saving.
            mainEvent.DMSType = If(mdTools.IsEmpty(strDMSType), "E-Mail", strDMSType)
            mainEvent.File = mdTools.MakeArchivePath(strArchivedFile)
            mainEvent.FileSize = mdTypes.MakeIntNullable(clArchiveStorage.GetFileSize(mainEvent.File))
            If bSaveImmediately Then mainEvent.Save(oDataBlock)
          Else
            'alle Files anfügen
            Dim attachedFile As clFile = oEvent.AddNewFile

            Dim strArchivedFile As String = attachedFile.GetFileName("E-Mail-Anhang_" & MakeText(iEntry), System.IO.Path.GetExtension(oEntry.FileName))
            oEntry.Save(strArchivedFile)

            attachedFile.DMSType = If(mdTools.IsEmpty(strDMSType), "E-Mail Anhang", strDMSType)
            attachedFile.File = mdTools.MakeArchivePath(strArchivedFile)
            attachedFile.FileSize = mdTypes.MakeIntNullable(clArchiveStorage.GetFileSize(attachedFile.File))

            ' Attachments take over the main file's case ID when it has one.
            If mdTools.IsNotEmpty(mainEvent.CaseID) Then
              attachedFile.CaseID = mainEvent.CaseID
            End If


            ' With immediate saving, the event is saved before each attachment file.
            If bSaveImmediately Then
              oEvent.Save()
              attachedFile.Save(oDataBlock)
            End If
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Stores every SaveList entry as its own new clFile linked to ridTarget, each saved
    ''' immediately. Entry 0 becomes type "E-Mail" under the
    ''' "E-Mail_&lt;barcode&gt;_&lt;subject&gt;" name, and later entries become "E-Mail Anhang"
    ''' files named by index. SaveList must already be set.
    ''' </summary>
    Public Sub SaveFileWithSubFiles(oDataBlock As clDataBlock, ridTarget As clRowIdentifier, Optional colFields As List(Of clRowData.clFieldData) = Nothing)
      If Me.SaveList.Count = 0 Then Return

      Dim mainFile As clFile = GetNewFileWithTarget(oDataBlock, ridTarget, colFields)

      For iEntry As Integer = 0 To SaveList.Count - 1
        Dim oEntry As frmSelectOutlookEmailAttachments.Entry = SaveList(iEntry)
        Dim blnIsMain As Boolean = TypeOf (oEntry.Item) Is clEmailMessage
        Dim strArchivePath As String = mdGlobals.MakeValidArchiveFileName(If(blnIsMain, "E-Mail_" & mainFile.DMSBarCodeKey & "_" & Subject, "Anhang " & mainFile.DMSBarCodeKey & System.IO.Path.GetFileNameWithoutExtension(oEntry.Name)), "_"c)

        If iEntry = 0 Then
          Dim strArchivedFile As String = mainFile.GetFileName(strArchivePath, System.IO.Path.GetExtension(oEntry.FileName))
          oEntry.Save(strArchivedFile)
          mainFile.DMSType = "E-Mail"
          mainFile.File = mdTools.MakeArchivePath(strArchivedFile)
          mainFile.Save(oDataBlock)
        Else
          'alle Files anfügen
          Dim attachedFile As clFile = GetNewFileWithTarget(oDataBlock, ridTarget, colFields)

          Dim strArchivedFile As String = attachedFile.GetFileName("E-Mail-Anhang_" & MakeText(iEntry), System.IO.Path.GetExtension(oEntry.FileName))
          oEntry.Save(strArchivedFile)
          attachedFile.DMSType = "E-Mail Anhang"
          attachedFile.File = mdTools.MakeArchivePath(strArchivedFile)
          attachedFile.Save(oDataBlock)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Creates a file record with a fresh counter ID from the FI table. A target in table 7R is
    ''' stored as the case ID and any other target as Target. Of colFields, only fields of table 7Q
    ''' are copied.
    ''' </summary>
    Private Function GetNewFileWithTarget(oDataBlock As clDataBlock, ridTarget As clRowIdentifier, colFields As List(Of clRowData.clFieldData)) As clFile
      Dim newfile As clFile = New clFile(oDataBlock, New clRowIdentifier(xtbl.FI.Table.GetCounterValue(oDataBlock), xtbl.FI.Table))

      If ridTarget.TableID = "7R" Then
        newfile.CaseID = ridTarget.Key
      Else
        newfile.Target = ridTarget
      End If

      'Copy predefined fields
      If Not colFields Is Nothing Then
        For Each fields As clRowData.clFieldData In colFields
          If (fields.Field.TableID = "7Q") Then 'FI
            newfile.SetField(fields)
          End If
        Next
      End If

      Return newfile
    End Function

    ''' <summary>
    ''' Keeps the old signature and always requests the whole message only.
    ''' </summary>
    <Obsolete("Use FromSelectedOutlookEmail(bSavedMessageOnly) instead")>
    Public Shared Function FromSelectedOutlookEmail(Optional dummy As String = Nothing) As clEmailMessage
      Return FromSelectedOutlookEmail(True)
    End Function

    ''' <summary>
    ''' Returns Nothing when no running Outlook is found. Using releases the Outlook COM object once
    ''' the selection has been read.
    ''' </summary>
    Public Shared Function FromSelectedOutlookEmail(bSaveMessageOnly As Boolean) As clEmailMessage
      Using oOutlook = New clOutlookAppHelper()
        If oOutlook.Init() Then
          Return oOutlook.GetSelectedEMail(bSaveMessageOnly)
        End If
      End Using
      Return Nothing
    End Function

    Public Shared Sub ClearCurrentOutlookEmail()
      clEmailMessage.CurrentOutlookEmail = Nothing
    End Sub

    ''' <summary>
    ''' Does nothing if no mail is pending. Otherwise it archives the mail through
    ''' SaveEventWithSubEvents and clears the shared reference, so a selected mail is saved at most
    ''' once through these methods.
    ''' </summary>
    Public Shared Sub SaveCurrentOutlookEmail(
      ByVal oDataBlock As clDataBlock,
      ByVal ridMainEvent As clRowIdentifier,
      Optional ByVal bSaveImmediately As Boolean = False,
      Optional oEventReference As clEventReference = Nothing,
      Optional strDMSType As String = Nothing
    )
      If Not clEmailMessage.CurrentOutlookEmail Is Nothing Then
        clEmailMessage.CurrentOutlookEmail.SaveEventWithSubEvents(oDataBlock, ridMainEvent, bSaveImmediately, oEventReference, strDMSType)
        clEmailMessage.CurrentOutlookEmail = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Counterpart of SaveCurrentOutlookEmail that stores the pending mail as files of ridTarget
    ''' and then clears it.
    ''' </summary>
    Public Shared Sub SaveCurrentOutlookEmailToTarget(
      oDataBlock As clDataBlock,
      ridTarget As clRowIdentifier,
      Optional colFields As List(Of clRowData.clFieldData) = Nothing)
      If Not CurrentOutlookEmail Is Nothing Then
        CurrentOutlookEmail.SaveFileWithSubFiles(oDataBlock, ridTarget, colFields)
        CurrentOutlookEmail = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Checks only that the Outlook class ID is registered under the classes root of the registry;
    ''' it neither starts Outlook nor checks that it is running. Any registry error yields False.
    ''' </summary>
    Public Shared ReadOnly Property IsOutlookAvailable As Boolean
      Get
        Try
          Using objKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Outlook.Application\CLSID")
            Return Not objKey Is Nothing
          End Using
        Catch ex As Exception
          Return False
        End Try
      End Get
    End Property

    ''' <summary>
    ''' The values are passed unchanged to the Outlook item's SaveAs in Save, so they must match
    ''' Outlook's own numbering.
    ''' </summary>
    Public Enum OlSaveAsType
      ''' <summary>
      ''' Save the item in text format.
      ''' </summary>
      olTXT = 0

      ''' <summary>
      ''' Save the item in Rich Text Format.
      ''' </summary>
      olRTF = 1

      ''' <summary>
      ''' Save the item in Outlook message format.
      ''' </summary>
      olMSG = 3

      ''' <summary>
      ''' Save the item in HTML format.
      ''' </summary>
      olHTML = 5

      ''' <summary>
      ''' Save the item in Outlook MSG Unicode format
      ''' </summary>
      ''' <remarks>
      ''' This constant is only supported in Outlook 2003 and later.
      ''' </remarks>
      olMSGUnicode = 9

      ''' <summary>
      ''' Saves the item in MHTML format.
      ''' </summary>
      ''' <remarks>
      ''' This constant is only supported in Outlook 2003 and later.
      ''' </remarks>
      olMHTML = 10
    End Enum

    ''' <summary>
    ''' Rebuilds a full MIME document from Outlook's MIME skeleton. Each part's header lines are
    ''' copied, and at the blank line that ends them the code inserts the part's content.
    ''' </summary>
    Public Class clMimeDocumentMerger
      Inherits clMimeDocument

      Const PidTagAttachContentId As String = "http://schemas.microsoft.com/mapi/proptag/0x3712001F"

      Friend Shared Function MergeMimeSkeleton(message As Object, strBoundary As String, strMhtml As String) As String
        Dim outDoc As StringBuilder = New StringBuilder()
        Dim state As MimeMultipartContext = New MimeMultipartContext()
        Dim inDoc = strMhtml.Split(vbCrLf)

        Dim headersBuilder As StringBuilder = New StringBuilder()

        Dim boundaryidx = 1

        ' The property value read into trueBody is compared with each part's Content-ID to find
        ' the part that receives the item's HTMLBody.
        Dim trueBody As String = MakeText(MakeText(message.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x1015001F")))

        Dim attachments As Object = message.Attachments
        Dim total As Integer = attachments.Count
        Dim attachmentsProps As List(Of MimeAttachment) = New List(Of MimeAttachment)()

        ' All Outlook attachments are saved to temp files up front together with their Content-ID,
        ' so parts can be matched by ID while the skeleton is walked. The temp files are deleted
        ' at the end.
        For i As Integer = 1 To total
          Dim tempFileName As String = mdTemporaryFiles.GetTemporaryFileName(".tmp", True, "", "").BuildUp()

          Dim outlookAttachment = attachments.Item(i)
          MakeText(outlookAttachment.SaveAsFile(tempFileName))
          attachmentsProps.Add(
            New MimeAttachment With {
              .Attachment = outlookAttachment,
              .AttachmentPropertyAccessor = .Attachment.PropertyAccessor,
              .ContentID = MakeText(.AttachmentPropertyAccessor.GetProperty(PidTagAttachContentId)),
              .TempFile = tempFileName
            }
          )
        Next

        Dim expectMultipartBoundaryOnBlankLine As String = Nothing

        ' Folded header lines, which are continuations starting with whitespace, are joined into
        ' inLine for parsing, while headersBuilder keeps the original lines for output.
        For i As Integer = 0 To inDoc.Length - 1
          Dim inLine As String = inDoc(i)
          headersBuilder.Clear()
          headersBuilder.AppendLine(inLine)

          ' Collect folded header lines (continuation lines start with whitespace, RFC 822)
          While (i + 1) < inDoc.Length
            Dim nextLine As String = inDoc(i + 1)
            If nextLine.Length > 0 AndAlso Char.IsWhiteSpace(nextLine(0)) Then
              inLine += nextLine.TrimStart()
              headersBuilder.AppendLine(nextLine)

              i += 1
            Else
              Exit While
            End If
          End While

          ' Skeleton content-ID lines are rewritten into Content-ID for matching and are not
          ' copied to the output. All other lines are copied as they are.
          If inLine.StartsWith("X-Exchange-Mime-Skeleton-Content-Id:") Then
            inLine = "Content-ID: " + inLine.Substring(36)
          Else
            outDoc.Append(headersBuilder)
          End If

          ' A boundary line starts a fresh part state. When a nested multipart header has switched
          ' the boundary, the saved outer boundary becomes current again once its line reappears.
          If expectMultipartBoundaryOnBlankLine IsNot Nothing AndAlso inLine.Equals(expectMultipartBoundaryOnBlankLine) Then
            state = New MimeMultipartContext()
            strBoundary = expectMultipartBoundaryOnBlankLine
            expectMultipartBoundaryOnBlankLine = Nothing
          ElseIf inLine.Equals(strBoundary) Then
            state = New MimeMultipartContext()
            boundaryidx += 1
          ElseIf inLine.Length = 0 Then
            ' A blank line ends a part's headers. The content comes from the attachment with the
            ' same Content-ID, or from HTMLBody encoded in the part's charset when the ID equals
            ' trueBody. Parts that match neither get nothing inserted.
            Dim attachment As MimeAttachment = attachmentsProps.Where(Function(x) x.ContentID = state.strContentID).Select(Function(x) x).FirstOrDefault()

            Dim attachmentContents As Byte() = Nothing
            If (attachment IsNot Nothing) Then
              attachmentContents = System.IO.File.ReadAllBytes(attachment.TempFile)
            ElseIf state.strContentID = trueBody Then
              Dim charSet As Encoding = state.CharSet
              Dim HTMLBody As String = CStr(message.HTMLBody)
              attachmentContents = charSet.GetBytes(HTMLBody)
            End If

            If attachmentContents IsNot Nothing Then
              ' The content is written in the part's transfer encoding, and base64 output is
              ' broken into lines of 76 characters. Transfer encodings other than base64,
              ' quoted-printable and 7bit produce no content.
              If state.strContentTransferEncoding.EqualsCI("base64") Then
                outDoc.AppendLine(Convert.ToBase64String(attachmentContents, Base64FormattingOptions.InsertLineBreaks))
              ElseIf state.strContentTransferEncoding.EqualsCI("quoted-printable") Then
                ' Characters up to 127 are copied as they are. Every other character is written as
                ' '=' followed by the hex of each of its bytes in the part's charset; for example,
                ' 'ü' in UTF-8 becomes "=c3=bc".
                Dim charSet As Encoding = state.CharSet
                Dim HTMLBody As String = charSet.GetString(attachmentContents)
                Dim sb As StringBuilder = New StringBuilder(HTMLBody.Length * 3)
                For Each c As Char In HTMLBody
                  If Convert.ToInt32(c) <= 127 Then
                    sb.Append(c)
                  Else
                    For Each b As Byte In charSet.GetBytes(CStr(c))
                      sb.AppendFormat("={0}", Convert.ToString(b, 16))
                    Next
                  End If
                Next
                outDoc.AppendLine(sb.ToString())
              ElseIf state.strContentTransferEncoding.EqualsCI("7bit") Then
                outDoc.AppendLine(System.Text.Encoding.ASCII.GetString(attachmentContents))
              End If

              outDoc.AppendLine()
            End If
          ElseIf inLine.StartsWithCI("Content-Type:") Then
            ' A nested multipart type with a boundary saves the current boundary and makes the
            ' nested one current.
            state.strContentType = inLine.Split(":"c, 2)(1).Trim()
            Dim contentType = state.ContentType
            If contentType.MediaType.StartsWithCI("multipart/") AndAlso mdTools.IsNotEmpty(contentType.Boundary) Then
              expectMultipartBoundaryOnBlankLine = strBoundary
              strBoundary = contentType.Boundary
            End If
          ElseIf inLine.StartsWithCI("Content-ID:") Then
            ' Angle brackets are stripped so the ID can be compared with the attachments'
            ' Content-IDs and with trueBody.
            state.strContentID = inLine.Split(":"c, 2)(1).Trim().TrimStart("<"c).TrimEnd(">"c)
          ElseIf inLine.StartsWithCI("Content-Transfer-Encoding:") Then
            state.strContentTransferEncoding = inLine.Split(":"c, 2)(1).Trim()
          End If
        Next

        For Each attachment As MimeAttachment In attachmentsProps
          System.IO.File.Delete(attachment.TempFile)
        Next

        Return outDoc.ToString()
      End Function

      ''' <summary>
      ''' Pairs an Outlook attachment with its property accessor, its Content-ID and the temp file
      ''' holding its data.
      ''' </summary>
      Public Class MimeAttachment
        Public ContentID As String
        Public Attachment As Object
        Public AttachmentPropertyAccessor As Object
        Public TempFile As String
      End Class

      'Helper class to hold the state of the current part of a MIME document
      Public Class MimeMultipartContext
        ''' <summary>
        ''' Header values of the part currently being read; a new instance starts at each boundary.
        ''' </summary>
        Friend strContentType As String = Nothing     ' Content-Type field for the current part
        Friend strContentTransferEncoding As String = Nothing   ' encoding of the block data, e.g. "base64" or "7bit"; this is not the character set
        Friend strContentID As String = Nothing     ' Content-ID of the current part

        ''' <summary>
        ''' Defaults to ASCII when the Content-Type has no charset. It needs strContentType to be
        ''' set, because ContentType is parsed anew from it on every access.
        ''' </summary>
        Public ReadOnly Property CharSet As Encoding
          Get
            Return Encoding.GetEncoding(mdTools.Coalesce(Of String)(ContentType.CharSet, "ASCII"))
          End Get
        End Property

        Friend ReadOnly Property ContentType As System.Net.Mime.ContentType
          Get
            Return New System.Net.Mime.ContentType(strContentType)
          End Get
        End Property
      End Class


    End Class

    ''' <summary>
    ''' Holds the running Outlook application found through the running-object table and releases it
    ''' on Dispose. Init must succeed before the Get... methods are called.
    ''' </summary>
    Public Class clOutlookAppHelper
      Implements IDisposable

      <System.Runtime.InteropServices.DllImport("oleaut32")>
      Public Shared Function GetActiveObject(ByRef rclsid As Guid, pvReserved As IntPtr, ByRef ppunk As IntPtr) As UInt32
      End Function

      Private oApp As Object = Nothing
      ''' <summary>
      ''' When no pointer is returned, GetObjectForIUnknown throws. The error is logged, the user is
      ''' asked to open Outlook, and False is returned.
      ''' </summary>
      Public Function Init() As Boolean
        ' Get handle to running instance of Outlook
        Try
          Dim objptr As IntPtr = IntPtr.Zero
          Dim clsidOutlook As New Guid("0006F03A-0000-0000-C000-000000000046")
          GetActiveObject(clsidOutlook, IntPtr.Zero, objptr)
          oApp = System.Runtime.InteropServices.Marshal.GetObjectForIUnknown(objptr)
        Catch ex As Exception
          mdLogger.LogException("FromSelectedOutlookEmail GetActiveObject", ex)
        End Try


        If oApp Is Nothing Then
          MsgBox(_T("Microsoft Outlook ist nicht geöffnet!" & vbCrLf & vbCrLf & "Bitte öffnen Sie Outlook.", Nothing))
          Return False
        End If

        Return True
      End Function

      ''' <summary>
      ''' Only the first selected item is used. An empty selection, a non-mail item or any other
      ''' error is shown to the user and yields Nothing. The explorer and selection COM objects are
      ''' released here.
      ''' </summary>
      Public Function GetSelectedEMail(bSaveMessageOnly As Boolean) As clEmailMessage
        Dim oSelection As Object = Nothing
        Try
          Dim oActiveExplorer As Object = oApp.ActiveExplorer
          oSelection = oActiveExplorer.Selection
          System.Runtime.InteropServices.Marshal.ReleaseComObject(oActiveExplorer) 'Fix Object reference error
          Dim intCount As Integer = oSelection.Count
          If intCount = 0 Then
            Throw New MimevelException("Es ist keine Nachricht in Outlook ausgewählt")
          End If
          Dim oMessage As Object = oSelection.Item(1)

          Return CreateEMailMessageInstance(oMessage, bSaveMessageOnly)
        Catch ex As Exception
          ShowError(ex, _T("Es ist keine Nachricht in Outlook ausgewählt", Nothing), True)
        Finally
          If Not oSelection Is Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oSelection)
          End If
        End Try
        Return Nothing
      End Function

      ''' <summary>
      ''' Looks the item up by its MAPI entry ID; errors are shown to the user and yield Nothing.
      ''' </summary>
      Public Function GetEMailByID(strMsgId As String, bSaveMessageOnly As Boolean) As clEmailMessage
        Try
          Dim oEmailItem As Object = oApp.GetNamespace("MAPI").GetItemFromID(strMsgId)
          Return CreateEMailMessageInstance(oEmailItem, bSaveMessageOnly)
        Catch ex As Exception
          ShowError(ex, _T("Es ist keine Nachricht in Outlook ausgewählt", Nothing), True)
        End Try

        Return Nothing
      End Function

      Public Function GetSentItemsFolderName() As String
        Return MakeText(oApp.GetNamespace("MAPI").GetDefaultFolder(5).FullFolderPath)
      End Function

      ''' <summary>
      ''' Only items whose MessageClass starts with "IPM.Note" are accepted. The new instance
      ''' becomes CurrentOutlookEmail before any dialog, so it stays set even if the user cancels.
      ''' With bSaveMessageOnly, the single entry "Gesamte E-Mail" with FileName ".msg" gives the
      ''' archived file the .msg extension; otherwise the user picks entries in
      ''' frmSelectOutlookEmailAttachments.
      ''' </summary>
      Private Function CreateEMailMessageInstance(oItem As Object, bSaveMessageOnly As Boolean) As clEmailMessage
        Dim strMessageClass As String = MakeText(oItem.MessageClass)
        If strMessageClass.StartsWith("IPM.Note") Then
          Dim oResult As New clEmailMessage(oItem)

          'As this will be the file name added to the event on system
          clEmailMessage.CurrentOutlookEmail = oResult

          'The message info will be saved to the main file and the attachments will be merged in one file
          If bSaveMessageOnly Then
            oResult.SaveList = New List(Of frmSelectOutlookEmailAttachments.Entry)
            oResult.SaveList.Add(New frmSelectOutlookEmailAttachments.Entry With {.Item = oResult, .Name = "Gesamte E-Mail", .FileName = ".msg"})
            Return oResult
          End If

          Dim oSelectForm As New frmSelectOutlookEmailAttachments(oResult)

          If oSelectForm.ShowDialog = DialogResult.OK Then
            oResult.SaveList = oSelectForm.GetResultList()
            If oResult.SaveList.Count = 0 Then
              ShowInfo(_T("Nichts ausgewählt", Nothing), _T("Es ist nichts zum Speichern ausgewählt", Nothing))
              Return Nothing
            End If
            Return oResult
          Else
            'User canceled
            Return Nothing
          End If
        Else
          Throw New mdGlobals.clLocalizedException("Das in Outlook ausgewählte Element muss eine E-Mail sein. Aktueller Typ=", strMessageClass)
        End If
      End Function

      ''' <summary>
      ''' Releases the Outlook application object if Init obtained one.
      ''' </summary>
      Public Sub Dispose() Implements IDisposable.Dispose
        If oApp IsNot Nothing Then
          System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
        End If

        GC.SuppressFinalize(Me)
      End Sub

    End Class

  End Class

#End Region

End Module
