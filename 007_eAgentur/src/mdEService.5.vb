' Connects the program to outside services: a ticket web API for creating, updating and attaching
' files to tickets, a support callback request with a supporter phone list, a chat webhook alert
' and public LEI registry lookups. It also turns one database query into nested dashboard JSON.
' The ticket and callback calls share the current user, the database UID settings and the ticket
' API token. They report problems through ShowError instead of throwing and signal failure with
' return values such as 0 or -1. AddTicket and the public RequestCallback first require the user
' to have a valid e-mail address, and Option Compare Text makes the = and <> string comparisons
' here ignore case.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Json
Imports Newtonsoft.Json.Linq
Imports System.Globalization
Imports mimevel.common.Exceptions

Partial Public Module mdEService

#Region "Mantis Tickets"
    'Tickets

    Public Function AddTicket(oTicket As clTicket) As Integer
        ' Builds a multipart form from the ticket and the current user, posts it to the NewTicket
        ' endpoint and returns the ticket number read from the JSON reply. Every failure path
        ' shows its error and returns 0, so callers must treat 0 as "no ticket created".
        Dim dataPost As clMimeData = New clMimeData()

        ' The type is sent as its lookup description. An unknown type yields no description, which
        ' the check below rejects before anything is sent.
        Dim strType As String = LookupList.GetDescription("TicketTyp", oTicket.Typ)
        Dim strCategory As String = oTicket.Category
        ' The category is sent as its raw value. The lookup only tests whether that value is
        ' known, and if it is not, the fixed fallback category replaces it.
        If LookupList.GetDescription("TicketKategorie", oTicket.Category) Is Nothing Then
            'Workaround: Wenn z.B. Kategorie "None" (none in DB, None in Code) immer die UserAssistance-Kategorie verwenden.
            strCategory = "UserAssistance"
        End If

        ' -----------------------------------------------------------------

        If String.IsNullOrEmpty(strType) Then
            ' The type is validated before the e-mail check, so an invalid type reports only this
            ' error and the user is not asked about the address.
            ShowError(_TF("Ungültiger Ticket-Typ: {0}", oTicket.Typ))
            Return 0
        End If

        ' The guard shows its own message, so this method only has to stop.
        If Not EnsureUserHasValidEMail() Then Return 0

        ' UploadTicketAttachment sends the same three identity fields (UID, TicketUID, token), so
        ' any change to them should be made in both places.
        dataPost.AddPart("UID", Settings.DBProps.UID.StringValue)
        dataPost.AddPart("TicketUID", Settings.DBProps.TicketSystemDeviatingUID.StringValue)
        dataPost.AddPart("token", GetTicketApiToken())
        ' The priority enum is sent as its underlying numeric value in text form, not as its name.
        dataPost.AddPart("priority", CInt(oTicket.Priority).ToString)
        dataPost.AddPart("type", strType)
        dataPost.AddPart("category", strCategory)
        dataPost.AddPart("username", User.UserID)
        dataPost.AddPart("from", User.EMail)
        dataPost.AddPart("subject", oTicket.Subject)
        ' UpdateTicket passes the description through the same AddXProMarker call, so new and
        ' edited descriptions reach the server in the same form.
        dataPost.AddPart("description", clTicket.AddXProMarker(oTicket.Description))
        dataPost.AddPart("component", SoftwareName)
        ' Adds the process bitness to the version text, for example "<version> x64" when running
        ' as a 64-bit process.
        dataPost.AddPart("program_version", GetMyVersion(False) & If(Isx64(), " x64", " x32"))
        ' The completion date is sent only when it is set, formatted as a zero-padded
        ' year-month-day string.
        If oTicket.RequestedCompletion IsNot Nothing Then dataPost.AddPart("requested_completion_date", CDate(oTicket.RequestedCompletion).ToString("yyyy-MM-dd"))

        Try
            ' Ticket posten
            Dim strResponse As String = clInetTransfer.PostForm(
                                                    dataPost,
                                                    GetTicketApiURL("NewTicket"),
                                                    1000000,
                                                    Nothing)

            ' The reply decides the outcome: text starting with "{" is read as JSON success, and
            ' anything else is taken as an error text from the server and shown unchanged.
            If strResponse.StartsWith("{"c) Then
                Dim [oR] = clJSON.ParseJSON(strResponse)
                Dim nTicketNumber As Integer = MakeInt([oR]("/ticket_number"))

                Return nTicketNumber
            Else
                ShowError(Nothing, _T("", Nothing), "", strResponse, Nothing)
            End If
        Catch ex As Exception
            ' Errors from posting or from parsing the JSON are shown here, and the method then
            ' falls through to return 0.
            ShowError(ex, _T("", Nothing), True)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Shared guard for AddTicket and the public RequestCallback. It shows the error itself and
    ''' names the logon user ID, so callers only need to exit when it returns False.
    ''' </summary>
    Private Function EnsureUserHasValidEMail() As Boolean
        If Not IsValidEMailAddress(User.EMail) Then
            ShowError(_TF("Zum Benutzer '{0}' ist keine gültige E-Mail-Adresse hinterlegt. Tickets können nur mit E-Mail-Adresse angelegt werden.", User.LogonUserID))
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Compares the old and new ticket and posts only the changed fields. It returns Nothing on
    ''' every path, and problems are only shown through ShowError. The URL takes its number from the
    ''' new ticket, and because a changed number is rejected below, that number always equals the
    ''' old one when a request is sent.
    ''' </summary>
    Public Function UpdateTicket(oOldTicket As clTicket, oNewTicket As clTicket) As String
        Dim strUrl As String = GetTicketApiURLForUID("UpdateTicket") & "&ticket_number=" & oNewTicket.TicketNr
        Dim dataPost As clMimeData = New clMimeData()

        Try
            ' Only three target states map to a "do" action. Moving from inquiry to assigned or
            ' in-process instead clears the milestone. Any other status change throws, the Catch
            ' reports it, and nothing is posted, not even the other changed fields.
            If oNewTicket.Status <> oOldTicket.Status Then
                Select Case oNewTicket.Status
                    Case clTicket.enStatus.enNew
                        dataPost.AddPart("do", "reopen")
                    Case clTicket.enStatus.enFixed
                        dataPost.AddPart("do", "fix")
                    Case clTicket.enStatus.enInvalid
                        dataPost.AddPart("do", "invalid")
                    Case Else
                        If IsOneOf(oNewTicket.Status, clTicket.enStatus.enAssigned, clTicket.enStatus.enInProcess) AndAlso
                           oOldTicket.Status = clTicket.enStatus.enInquiry Then
                            'Prozess-Milestone entfernen
                            dataPost.AddPart("milestone_id", "")
                        Else
                            Dim strOldStat As String = GetDescription(oOldTicket.Status)
                            Dim strNewStat As String = GetDescription(oNewTicket.Status)
                            Throw New MimevelException("Unerlaubte Ticket-Status-Änderung (" & strOldStat & " -> " & strNewStat & ")")
                        End If
                        Exit Select
                End Select
            End If
            ' This check runs before the form is posted, so a changed ticket number aborts the
            ' whole update.
            If oNewTicket.TicketNr <> oOldTicket.TicketNr Then
                Throw New MimevelException("Die Ticket-Nr darf nicht geändert werden (#" & CStr(oOldTicket.TicketNr) & " -> #" & CStr(oNewTicket.TicketNr) & ")")
            End If

            If oNewTicket.Priority <> oOldTicket.Priority Then dataPost.AddPart("priority", CInt(oNewTicket.Priority).ToString)
            'Type und Kategorie werden bewusst nicht aktualisiert

            If oNewTicket.Subject <> oOldTicket.Subject Then dataPost.AddPart("subject", oNewTicket.Subject) 'ist zwar NOT NULL, könnte aber noch leer sein.

            ' Under Option Compare Text this <> ignores case, as does the subject comparison
            ' above, so a change only in letter case is not sent. An emptied description is never
            ' sent either, so a description cannot be cleared through this method.
            If IsNotEmpty(oNewTicket.Description) AndAlso
               oNewTicket.Description <> oOldTicket.Description Then
                dataPost.AddPart("description", clTicket.AddXProMarker(oNewTicket.Description))
            End If
            ' The date is sent when it is newly set or changed. Removing it, so that the new value
            ' is Nothing, is not transmitted.
            If oNewTicket.RequestedCompletion IsNot Nothing AndAlso
               (oOldTicket.RequestedCompletion Is Nothing OrElse oNewTicket.RequestedCompletion <> oOldTicket.RequestedCompletion) Then
                dataPost.AddPart("requested_completion_date", CDate(oNewTicket.RequestedCompletion).ToString("yyyy-MM-dd"))
            End If

            ' When nothing changed, no request is made and the preset "OK" passes the check below,
            ' so an update with no changes succeeds silently.
            Dim strResponse As String = "OK"
            If dataPost.Parts.Count > 0 Then
                strResponse = clInetTransfer.PostForm(
                    dataPost,
                    strUrl,
                    1000000,
                    Nothing)
            End If

            ' Success is any reply beginning with "OK". String.StartsWith is case-sensitive and is
            ' not affected by Option Compare Text.
            If Not strResponse.StartsWith("OK") Then
                ShowError(strResponse)
            End If
        Catch ex As Exception
            ShowError(ex, _T("", Nothing), True)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and delegates. An IOException from ReadAllBytes is raised
    ''' here, outside the other overload's IOException handler, so it reaches the caller.
    ''' </summary>
    <Obsolete("Use constructor with additional arrFileData instead")>
    Public Function UploadTicketAttachment(nTicketNumber As Integer, strFilePath As String) As Integer
        Return UploadTicketAttachment(
            nTicketNumber:=nTicketNumber,
            strFileName:=Path.GetFileName(strFilePath),
            arrFileData:=IO.File.ReadAllBytes(strFilePath))
    End Function

    ''' <summary>
    ''' Returns the ticket number from the JSON reply on success and -1 on any failure. The first
    ''' Try covers only building the form, and an IOException there produces the file-open message.
    ''' </summary>
    Public Function UploadTicketAttachment(nTicketNumber As Integer, strFileName As String, arrFileData() As Byte) As Integer
        Dim dataPost As clMimeData = New clMimeData()


        Try
            dataPost.AddPart("UID", Settings.DBProps.UID.StringValue)
            dataPost.AddPart("TicketUID", Settings.DBProps.TicketSystemDeviatingUID.StringValue)
            dataPost.AddPart("token", GetTicketApiToken())
            dataPost.AddPart("ticket_id", nTicketNumber.ToString)
            ' The file is always sent with the generic binary content type, whatever its
            ' extension.
            dataPost.AddFile(strFileName, "application/octet-stream", arrFileData)
        Catch ex As IOException
            ShowError(_TF("Fehler beim Öffnen der Datei." & vbNewLine & "{0}", ex.Message))
            Return -1
        End Try

        Try
            Dim strResponse As String = clInetTransfer.PostForm(
                                                    dataPost,
                                                    GetTicketApiURL("FileUpload"),
                                                    1000000,
                                                    Nothing)

            ' Follows the same JSON-or-error-text convention as AddTicket. The error branch shows
            ' the reply and falls through to return -1.
            If strResponse.StartsWith("{"c) Then
                Dim [oR] = clJSON.ParseJSON(strResponse)
                Return MakeInt([oR]("/ticket_number"))
            Else
                ShowError(Nothing, _T("", Nothing), "", strResponse, Nothing)
            End If
        Catch ex As Exception
            ShowError(ex, _T("", Nothing), True)
            Return -1
        End Try

        Return -1
    End Function
#End Region

#Region "Support"
    ''' <summary>
    ''' Checks the e-mail guard, then fills in the current user's full name and e-mail address for
    ''' the private overload.
    ''' </summary>
    Public Sub RequestCallback(strTelNo As String, strSupportUser As String, strMessage As String)
        If Not EnsureUserHasValidEMail() Then Exit Sub

        RequestCallback(strTelNo, User.FullName, User.EMail, strSupportUser, strMessage)
    End Sub

    ''' <summary>
    ''' Sends the request as a GET query string. Each value is URL-encoded, so spaces, "&amp;" or
    ''' "=" in the message cannot break or add parameters. The customer UID comes from .Value here,
    ''' while the form posts use .StringValue.
    ''' </summary>
    Private Sub RequestCallback(strTelNo As String, strUserName As String, strUserEmail As String, strSupportUser As String, strMessage As String)
        Try
            Dim strResponse As String =
                clInetTransfer.GetPage(
                    GetTicketApiURL("RequestCallback") _
                                & "?telNo=" & WebUtility.UrlEncode(strTelNo) _
                                & "&user_name=" & WebUtility.UrlEncode(strUserName) _
                                & "&user_email=" & WebUtility.UrlEncode(strUserEmail) _
                                & "&supporter=" & WebUtility.UrlEncode(strSupportUser) _
                                & "&customerUID=" & WebUtility.UrlEncode(Settings.DBProps.UID.Value) _
                                & "&message=" & WebUtility.UrlEncode(strMessage),
                    Nothing,
                    True)

            ' The reply is trimmed and compared with "OK". Option Compare Text makes this
            ' comparison ignore case, so "ok" also passes. Any other reply is thrown so that it
            ' takes the same ShowError path as network errors.
            If Not strResponse.Trim = "OK" Then
                Throw New MimevelException(strResponse)
            End If
        Catch ex As Exception
            ShowError(ex, _T("", Nothing), True)
        End Try
    End Sub

    ''' <summary>
    ''' Downloads a text list decoded as windows-1252 and maps each supporter name to a phone
    ''' number. If the download yields Nothing, an empty dictionary is returned.
    ''' </summary>
    Public Function GetSupportersList() As Dictionary(Of String, String)
        Dim liResult As New Dictionary(Of String, String)

        Dim strContent As String = _
            clInetTransfer.DownloadPage("https://lic.example/lic/fernwartung-seats.php?version=2&owner=" & WebUtility.UrlEncode(Settings.DBProps.UID.Value), System.Text.Encoding.GetEncoding("windows-1252"))
        If strContent IsNot Nothing Then
            ' Accepts both CRLF and LF line ends and drops empty lines. Lines starting with "#"
            ' are skipped as comments.
            Dim arrContentLines As String() = strContent.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            For Each strLine In arrContentLines
                If Not strLine.StartsWith("#"c) Then
                    ' Fields are separated by ";" and have their surrounding double quotes
                    ' stripped. Field 0 holds the name and field 3 the phone number, so every
                    ' non-comment line must have at least four fields.
                    Dim arrLineData() As String = Array.ConvertAll(strLine.Split(";", StringSplitOptions.None), Function(x) x.Trim(ControlChars.Quote))

                    ' Splits the name on single spaces and trims each piece before rejoining with
                    ' single spaces. Only whitespace other than the separating spaces, such as
                    ' tabs, is removed, and runs of spaces are kept.
                    Dim arrNameData() As String = Array.ConvertAll(arrLineData(0).Split(" "c, StringSplitOptions.None), Function(x) x.Trim())
                    Dim strFullName As String = String.Join(" ", arrNameData)
                    Dim strTelNo As String = arrLineData(3)

                    liResult.AddOrSet(strFullName, strTelNo)
                End If
            Next
        End If

        Return liResult
    End Function
#End Region

    Public Sub SendMimevelAlert(strMessage As String)

        strMessage = EncodeForMMJson(strMessage)
        strMessage = strMessage.Replace("\", "&#92;")

        Dim strUrl As String = "https://work.example/chat/hooks/WEBHOOK_ID_PLACEHOLDER"
        Dim strUser As String = "Watchdog"
        Dim strChannel As String = "ops"

        Dim Params As New Collections.Specialized.NameValueCollection

        ' Builds the JSON text by hand. The payload holds the UID on the first line, then the
        ' message, then the database and server in a code block. Backslashes in the server name
        ' are doubled for JSON, so "host\inst" is written as "host\\inst" and decodes back to a
        ' single backslash.
        Params("payload") = "{""text"":""" & Settings.UID & "\n" & strMessage & "\n```" & Settings.Database & " " & EncodeForMMJson(Settings.Server).Replace("\", "\\") & "```"",""channel"":""" & strChannel & """,""username"":""" & strUser & """}"

        ' There is no Catch here, so any error from the webhook post propagates to the caller.
        Using wc = CreateWebClient()
            wc.UploadValues(strUrl, "POST", Params)
        End Using
    End Sub

    ''' <summary>
    ''' Prepares text for embedding in a JSON string without a full escaper: double quotes become
    ''' single quotes, and every line break becomes the two characters \n. For example, "a" CRLF "b"
    ''' LF "c" ends as a\nb\nc. CRLF must be reduced first, or it would produce two breaks.
    ''' </summary>
    Private Function EncodeForMMJson(strText As String) As String
        strText = strText.Replace("""", "'")    'Anführungsstriche "escapen" geht nicht. Also einfach " durch ' ersetzen.

        strText = strText.Replace(vbCrLf, vbCr) ' ersetze CR+LF durch einfaches CR
        strText = strText.Replace(vbLf, vbCr)   ' danach ersetze einfaches LF durch CR
        strText = strText.Replace(vbCr, "\n")   ' danach ersetze alle einfachen CR (die aus den Doppelten entstanden sind) durch "\n"

        Return strText
    End Function

    'Routen für Deutschland bei OpenLeis: /entities.json und /search/q/{0}.json
    Public Function QueryLEIData(strSearch As String) As clLEIEntry()
        ' Splits the search text on URL-significant characters and whitespace and joins the parts
        ' with "+", so the query forms a single path segment: "Foo Bar, Ltd" becomes
        ' "Foo+Bar+Ltd". Any failure returns an empty array, so callers cannot tell "no hits" from
        ' an error.
        Try
            Dim arrSearch = strSearch.Split(New String() {"&", "\", "/", "?", " ", ",", ";", vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim strJoinedSearch = String.Join("+", arrSearch)
            Dim strUrl As String = $"http://openleis.com/legal_entities/search/q/{strJoinedSearch}.json"
            ' DataContractJsonSerializer reads from a stream, so the reply text is converted back
            ' to UTF-8 bytes in a MemoryStream.
            Dim serializer = New DataContractJsonSerializer(GetType(clLEIEntry()))
            Using msTmp = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(clInetTransfer.GetPage(strUrl, Nothing, False)))
                Return CType(serializer.ReadObject(msTmp), clLEIEntry()).ToArray()
            End Using
        Catch ex As Exception
            Return Array.Empty(Of clLEIEntry)()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one entry by LEI, and any failure (network, missing entry or parse error) returns
    ''' Nothing.
    ''' </summary>
    Public Function GetLEIData(strLEI As String) As clLEIEntry
        Try
            Dim strUrl As String = $"http://openleis.com/legal_entities/{strLEI}.json"
            Dim serializer = New DataContractJsonSerializer(GetType(clLEIEntry))
            Using msTmp = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(clInetTransfer.GetPage(strUrl, Nothing, False)))
                Return CType(serializer.ReadObject(msTmp), clLEIEntry)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The recursive CTE starts at supervisors whose structure number is empty, null or their own
    ''' number. It then walks down the hierarchy, prepending each child to the path and stopping
    ''' below level 50 so that cycles end. For root R, child C and grandchild G, the path of G is
    ''' "G/C/R". The ORDER BY is required, because the loop below groups rows by detecting changes
    ''' in BE_BeNr and KU_MgNr.
    ''' </summary>
    Public Function GetDashboardJSON(oDatablock As clDataBlock, Optional strBeNr As String = Nothing) As String
        Dim strQuery As String = "
	WITH Struktur(BeNr, StrukturBeNr, Path, LEVEL)
	AS
	(
	-- Startpunkt
	SELECT     BE_BeNr, BE_StrukturBeNr, CONVERT(VARCHAR(Max), BE_BeNr), 1
	FROM         Agentur_BE_Betreuer
	WHERE IsNull(BE_StrukturBeNr, '') IN ( BE_BeNr, '')
	UNION ALL
	SELECT BE_BeNr, BE_StrukturBeNr, CONVERT(VARCHAR(MAX), BE_BeNr + '/' + Path ),  Level+1
	FROM Agentur_BE_Betreuer INNER JOIN Struktur 
	ON Agentur_BE_Betreuer.BE_StrukturBeNr = Struktur.BeNr AND Agentur_BE_Betreuer.BE_BeNr != Struktur.BeNr
	AND Level<50
	)

	SELECT 
	BE_BeNr, BE_Search = BAD.AD_Suchname, BE_Created, BE_Birth = BAD.AD_GebDat, BE_Land = BAD.AD_Land, BE_PLZ = BAD.AD_PLZ, BE_Ort = BAD.AD_Wohnort, BE_Lon = BAD.AD_Laengengrad, BE_Lat = BAD.AD_Breitengrad, BE_Upline = Path
	, KU_MgNr, KU_Search = KAD.AD_Suchname, KU_Created, KU_Birth = KAD.AD_GebDat, KU_Land = KAD.AD_Land, KU_PLZ = KAD.AD_PLZ, KU_Ort = KAD.AD_Wohnort, KU_Lon = KAD.AD_Laengengrad, KU_Lat = KAD.AD_Breitengrad
	, VT_VertragsNr, VT_Tarif, VT_Owner, VT_VersSumme, VT_Status, VT_DateVertrag
	FROM Struktur
	INNER JOIN Agentur_BE_Betreuer ON BE_BeNr = BeNr
	INNER JOIN Agentur_AD_Adressen BAD ON BAD.AD_ID = BE_AddressID AND BAD.AD_Owner = BE_Owner
	LEFT JOIN Agentur_VT_Vertraege ON VT_BeNr = BE_BeNr AND VT_t20t50owner = BE_Owner
	LEFT JOIN Agentur_KU_Kunden ON KU_MgNr = VT_MgNr AND KU_Owner = VT_t20t10owner
	LEFT JOIN Agentur_AD_Adressen KAD ON KAD.AD_ID = KU_AddressID AND KAD.AD_Owner = KU_Owner
	ORDER BY BE_BeNr, KU_MgNr, VT_VertragsNr
	"

        Dim dtResult As DataTable
        dtResult = oDatablock.GetDataEngine().GetDataTableFromQuery(strQuery, True, Nothing, -1)

        Dim jaROOT As JArray = New JArray()
        Dim jaCONTRACTS As JArray = Nothing
        Dim jaCUSTOMERs As JArray = Nothing
        Dim strLastBeNr As String = ""
        Dim strLastCustomerID As String = ""

        ' A value that converts to Nothing becomes an empty string. Dates use year-month-day form,
        ' and numbers use the invariant culture, so decimals use a point whatever the UI culture
        ' is: 1234.5 is written as "1234.50", and coordinates keep their full precision.
        Dim fmtDate As Func(Of Object, String) = Function(dDate As Object) If(MakedateNullable(dDate, Nothing)?.ToString("yyyy-MM-dd"), "")
        Dim fmtDeci2 As Func(Of Object, String) = Function(dValue As Object) If(MakeDecimalNullable(dValue, Nothing, 10)?.ToString("F2", CultureInfo.InvariantCulture), "")
        Dim fmtCoord As Func(Of Object, String) = Function(dValue As Object) If(MakeDoubleNullable(dValue, Nothing)?.ToString(CultureInfo.InvariantCulture), "")
        ' Builds the region keys from the country code plus the first one to three ZIP characters:
        ' "DE" with "12345" gives ["DE","DE1","DE12","DE123"], and an empty ZIP gives "DE" four
        ' times.
        Dim fmtRegions As Func(Of String, String, JArray) = Function(strCountry As String, strPLZ As String) (New JArray(strCountry, strCountry & Left(strPLZ, 1), strCountry & Left(strPLZ, 2), strCountry & Left(strPLZ, 3)))

        For Each drDataRow As DataRow In dtResult.Rows
            Try
                ' The upline array starts with the supervisor itself and ends at the root. With a
                ' filter, a supervisor outside the given number's subtree is skipped. strLastBeNr
                ' is not updated in that case, so every following row of the same supervisor fails
                ' the same test and is skipped too.
                If Not strLastBeNr.Equals(drDataRow("BE_BeNr").ToString()) Then
                    Dim arrUpline() As String = MakeText(drDataRow("BE_Upline").ToString()).Split("/", StringSplitOptions.None)
                    If IsNotEmpty(strBeNr) AndAlso Not arrUpline.Contains(strBeNr) Then Continue For
                    Dim jSponsorContainer As New JObject

                    strLastBeNr = drDataRow("BE_BeNr").ToString()
                    jSponsorContainer.Add("id", strLastBeNr)
                    jSponsorContainer.Add("name", MakeText(drDataRow("BE_Search").ToString))
                    jSponsorContainer.Add("birthdate", fmtDate(drDataRow("BE_Birth")))

                    jSponsorContainer.Add("upline", New JArray(arrUpline))
                    jSponsorContainer.Add("countryCode", MakeText(drDataRow("BE_Land").ToString))
                    jSponsorContainer.Add("city", MakeText(drDataRow("BE_Ort").ToString))
                    jSponsorContainer.Add("zip", MakeText(drDataRow("BE_PLZ").ToString))
                    jSponsorContainer.Add("lat", fmtCoord(drDataRow("BE_Lat")))
                    jSponsorContainer.Add("lon", fmtCoord(drDataRow("BE_Lon")))

                    jSponsorContainer.Add("regions", fmtRegions(MakeText(drDataRow("BE_Land").ToString), MakeText(drDataRow("BE_PLZ").ToString)))

                    ' The customer array of the newly started supervisor becomes the target for
                    ' the following customer objects.
                    jaCUSTOMERs = New JArray()
                    jSponsorContainer.Add("customers", jaCUSTOMERs)

                    jaROOT.Add(jSponsorContainer)
                End If

                If Not strLastCustomerID.Equals(drDataRow("KU_MgNr").ToString()) Then
                    Dim jCustomerContainer As New JObject

                    strLastCustomerID = drDataRow("KU_MgNr").ToString()
                    jCustomerContainer.Add("id", strLastCustomerID)
                    jCustomerContainer.Add("name", MakeText(drDataRow("KU_Search").ToString))
                    jCustomerContainer.Add("birthdate", fmtDate(drDataRow("KU_Birth")))

                    jCustomerContainer.Add("countryCode", MakeText(drDataRow("KU_Land").ToString))
                    jCustomerContainer.Add("city", MakeText(drDataRow("KU_Ort").ToString))
                    jCustomerContainer.Add("zip", MakeText(drDataRow("KU_PLZ").ToString))
                    jCustomerContainer.Add("lat", fmtCoord(drDataRow("KU_Lat")))
                    jCustomerContainer.Add("lon", fmtCoord(drDataRow("KU_Lon")))
                    jCustomerContainer.Add("regions", fmtRegions(MakeText(drDataRow("KU_Land").ToString), MakeText(drDataRow("KU_PLZ").ToString)))


                    ' Contracts in the following rows are added to this customer until KU_MgNr
                    ' changes.
                    jaCONTRACTS = New JArray()
                    jCustomerContainer.Add("contracts", jaCONTRACTS)

                    jaCUSTOMERs.Add(jCustomerContainer)
                End If

                'Contract...
                If IsNotEmpty(MakeText(drDataRow("VT_VertragsNr").ToString)) Then
                    Dim jContract As New JObject()

                    jContract.Add("id", MakeText(drDataRow("VT_VertragsNr").ToString))
                    jContract.Add("product", MakeText(drDataRow("VT_Owner").ToString))
                    jContract.Add("plan", MakeText(drDataRow("VT_Tarif").ToString))
                    jContract.Add("state", MakeText(drDataRow("VT_Status").ToString))
                    jContract.Add("total", fmtDeci2(drDataRow("VT_VersSumme")))
                    jContract.Add("date", fmtDate(drDataRow("VT_DateVertrag")))

                    jaCONTRACTS.Add(jContract)
                End If

            Catch ex As Exception
                ' An error in one row is shown in a message box, and the loop continues with the
                ' next row instead of aborting the whole result.
                MessageBox.Show(ex.ToString())
            End Try
        Next

        ' Returns the supervisors as a JSON array, each with its nested customers and their
        ' contracts, in Newtonsoft's indented format.
        Return jaROOT.ToString()
    End Function

    ''' <summary>
    ''' Wraps the single identifier in a one-element list and forwards both flags unchanged to the
    ''' list overload.
    ''' </summary>
    Public Function NotifyOpenDataPartner(oIdentifier As clRowIdentifier, strPartnerId As String, Optional bThrowExceptionsOnMissingData As Boolean = True, Optional bShowErrorMessage As Boolean = False) As String
        Return NotifyOpenDataPartner(New List(Of clRowIdentifier) From {oIdentifier}, strPartnerId, bThrowExceptionsOnMissingData, bShowErrorMessage)
    End Function

End Module
