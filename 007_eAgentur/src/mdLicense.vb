' Manages product licensing against a remote licence server: it obtains an activation key,
' exchanges encrypted licence XML, stores both in the database properties and decides per task
' whether a licence is valid, close to expiry or expired. The key and the licence data are both
' stored encrypted with a system token built from the database UID, database name and server, or
' with an override token, so every later read needs that same token. LicenseCheck drives the order
' of steps: check the stored key, activate silently or through the licence form, fetch licence
' data, then compare the task's date. Decoded licence data is cached, and the cache entry is
' dropped whenever new data is stored. LicenseDataClient carries the licence as XML, which it
' builds and parses by reflection over its public properties.
Imports System.IO, System.Xml
Imports System.Text
Imports System.Globalization
Imports System.Collections.Specialized
Imports mimevel.common

Public Module mdLicense
    Const DisableSilentActivation As Boolean = False 'used for debugging purposes
    ''' <summary>
    ''' Day threshold below which LicenseCheck reports enLicExpiresSoon; SendLoginSecMail also uses
    ''' it as its number of send attempts.
    ''' </summary>
    Const nLicenseWarningWhenLessThanDays = 10
    Public Const CHECK_ERROR = "check failed"

    ''' <summary>
    ''' Holds the deserialized LicenseDataClient under the key "License", so GetLicenseData decrypts
    ''' and parses only on a cache miss.
    ''' </summary>
    Private gmoLicenseCache As New clCache
    ''' <summary>
    ''' When not Nothing, GetLicSystemToken returns this value instead of building a token from the
    ''' current database, so stored key and licence data are decrypted with it.
    ''' </summary>
    Private mstrRemoteDbMasterKeyToken As String = Nothing

    ''' <summary>
    ''' Tasks start at -1 and the following members count up from 0; each task except StartAlways
    ''' has its own licence date in LicenseDataClient, reached through one of the DateN properties.
    ''' </summary>
    Public Enum enLicenseTask
        StartAlways = -1

        StartIxbeRen
        StartIxbeRenProvCalculation

        StartDalmeRia
        StartDalmeRiaReportingAIFMD
        StartDalmeRiaReportingBBk
        StartDalmeRiaReportingCRS
        StartDalmeRiaLiquiPlan
        StartDalmeRiaPortfolio
        StartDalmeRiaRisk

        StartMimevelLive
        StartDalmeRiaReportingK34

        StartIxbeRenMaterialManagement

        StartDalmeRiaReportingAWZEL
        ''' <summary>
        ''' Alias with the same value as StartDalmeRiaReportingAWZEL, so both names read and write
        ''' the same licence date (Date12).
        ''' </summary>
        StartDalmeRiaReportingZBS = StartDalmeRiaReportingAWZEL


        StartIxbeRenCaseManagement

        StartDalmeRiaReportingFATCA
        StartDalmeRiaReportingAUSWI

        StartMimevelOnline

        StartDalmeRiaReportingFSAK
        StartOpenDataImport
        StartMimevelSign

        StartTokenSale

        StartDalmeRiaReportingDac6

        StartDalmeRiaTaxDeclarationFEIN

        StartThirdParties

        StartReportingRegisterOfInformation
    End Enum

    ''' <summary>
    ''' LicenseCheckPositive treats both enLicValid and enLicExpiresSoon as usable; only
    ''' enLicExpired counts as negative.
    ''' </summary>
    Public Enum enLicense
        enLicValid
        enLicExpiresSoon
        enLicExpired
    End Enum

    ''' <summary>
    ''' Maps the running product to the task whose check runs the full activation and renewal
    ''' sequence in LicenseCheck; an unknown product shows an error and falls back to StartIxbeRen.
    ''' </summary>
    Public Function GetLicenseTaskForProductStart() As enLicenseTask
        Select Case Software
            Case enSoftware.enIxbeRen : Return enLicenseTask.StartIxbeRen
            Case enSoftware.enDalmeRia : Return enLicenseTask.StartDalmeRia
            Case enSoftware.enMimevelLive : Return enLicenseTask.StartMimevelLive
            Case Else
                mdTools.ShowError(_T("Die Lizenzierungs-Aufgabe konnte nicht bestimmt werden!", Nothing))
                Return enLicenseTask.StartIxbeRen
        End Select
    End Function


    ''' <summary>
    ''' An activation exists once an encrypted key has been stored by ActivationSetKey; the value is
    ''' not decrypted here, so a key that cannot be read still counts as present.
    ''' </summary>
    Public Function ActivationExists() As Boolean
        Return Not String.IsNullOrEmpty(Settings.DBProps.LicenseKey.Value)
    End Function

    ''' <summary>
    ''' The token in the query lets the server tie the issued key to this system; the same token
    ''' later decrypts the stored key.
    ''' </summary>
    Public Function ActivationURL() As String
        Return Settings.LicenseServerUrl & "lic/?do=ac&tok=" & GetLicSystemToken()
    End Function

    ''' <summary>
    ''' The clCryptoKey constructor acts as the validity check for the server's answer: if it
    ''' throws, nothing is stored and False is returned; otherwise only k.Key is kept, encrypted
    ''' with the system token.
    ''' </summary>
    Public Function ActivationSetKey(strKey As String) As Boolean
        Try
            Dim k As New clCryptoAPI.clCryptoKey(strKey)
            Settings.DBProps.LicenseKey.Value = clCryptoAPI.EncryptSymmetric(k.Key, GetLicSystemToken)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fetches a key with a plain GET to the activation URL and stores it; returns the raw response
    ''' on success and Nothing on any failure, which is logged.
    ''' </summary>
    Public Function ActivationTrySilent() As String
        Try
            Dim str As String

            str = RequestWebService(ActivationURL())
            If ActivationSetKey(str) Then Return str
            Return Nothing

        Catch ex As Exception
            LogException("mdLicense:ActivationTrySilent", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like ActivationExists, this only checks that encrypted licence data is stored, not that it
    ''' decrypts or passes CheckXML.
    ''' </summary>
    Public Function LicenseExists() As Boolean
        Return Not String.IsNullOrEmpty(Settings.DBProps.LicenseData.Value)
    End Function

    ''' <summary>
    ''' Builds the server address as base URL, service path, command and token; for example
    ''' LicenseURL("ck", "check", "lic") gives Settings.LicenseServerUrl &amp;
    ''' "lic/?do=ck&amp;tok=check". An empty strTok falls back to the system token.
    ''' </summary>
    Public Function LicenseURL(Optional ByVal strCmd As String = "re", Optional ByVal strTok As String = Nothing, Optional ByVal strService As String = "lic") As String
        Return Settings.LicenseServerUrl & strService & "/?do=" & strCmd & "&tok=" & If(IsNotEmpty(strTok), strTok, GetLicSystemToken())
    End Function

    ''' <summary>
    ''' Sends the stored licence data back to the server when it can be read, otherwise a fresh
    ''' client filled with the current database tokens, so the server always receives the
    ''' identifying DB, Server and UID fields.
    ''' </summary>
    Public Function LicenseRequest() As String
        Dim s As LicenseDataClient

        s = GetLicenseData()
        If s Is Nothing Then
            s = New LicenseDataClient
            s.FillTokens()
        End If

        Return LicenseRequest(s.Serialize)
    End Function

    ''' <summary>
    ''' Encrypts any XML with the activation key, which is first decrypted with the system token;
    ''' throws if no usable key is stored, which LicenseCheck uses as its token check.
    ''' </summary>
    Public Function LicenseRequest(strXML As String) As String
        Dim k As clCryptoAPI.clCryptoKey

        k = New clCryptoAPI.clCryptoKey(clCryptoAPI.DecryptSymmetric(Settings.DBProps.LicenseKey.Value, GetLicSystemToken()))
        Return k.Encrypt(strXML)
    End Function

    ''' <summary>
    ''' Stores server licence data only when CheckXML accepts it against the activation key; any
    ''' exception, including a key that cannot be decrypted, returns False and leaves the stored
    ''' data unchanged.
    ''' </summary>
    Public Function LicenseSetData(strXMLData As String) As Boolean
        Try
            Dim k As clCryptoAPI.clCryptoKey

            k = New clCryptoAPI.clCryptoKey(clCryptoAPI.DecryptSymmetric(Settings.DBProps.LicenseKey.Value, GetLicSystemToken()))
            If k.CheckXML(strXMLData) Then
                ' Drops the cached copy before storing, so the next GetLicenseData decodes the new
                ' data instead of serving the old licence.
                gmoLicenseCache.Remove("License")
                Settings.DBProps.LicenseData.Value = clCryptoAPI.EncryptSymmetric(strXMLData, GetLicSystemToken)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Posts the encrypted licence request and stores the answer; returns the answer on success and
    ''' Nothing on any failure, without logging.
    ''' </summary>
    Public Function LicenseTrySilent() As String
        Try
            Dim str As String
            str = RequestWebService(LicenseURL(), LicenseRequest())
            If LicenseSetData(str) Then Return str
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses a form POST with a single "data" field when there is a payload and a plain GET
    ''' otherwise; the response bytes are always decoded as UTF-8.
    ''' </summary>
    Private Function RequestWebService(strURL As String, Optional data As String = Nothing) As String
        Dim w As System.Net.WebClient = mdEService.CreateWebClient
        Dim str As String

        If IsNotEmpty(data) Then
            Dim r As New NameValueCollection

            r.Add("data", data)
            str = Encoding.UTF8.GetString(w.UploadValues(strURL, r))
        Else
            str = Encoding.UTF8.GetString(w.DownloadData(strURL))
        End If

        Return str
    End Function

    ''' <summary>
    ''' Succeeds only when the check endpoint returns exactly "OK"; a different answer raises
    ''' LIC-0001 inside the Try, and that exception, like any transport error, is caught and
    ''' rethrown wrapped with CHECK_ERROR.
    ''' </summary>
    Public Sub CheckWebService()
        Dim str As String = LicenseURL("ck", "check", "lic")
        Try
            Dim b = RequestWebService(str)
            If b <> "OK" Then
                Throw New Exceptions.MimevelException("LIC-0001",
                                                         "Fehler: CheckWebService lieferte {0}",
                                                         "Error: CheckWebService returned error {0}",
                                                         b)
            End If
        Catch ex As Exception
            Throw New Exceptions.MimevelException(CHECK_ERROR, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Empties both the stored key and the licence data, so the next LicenseCheck starts again with
    ''' activation; with the default bShowMessage it tells the user and then calls ExitApplication.
    ''' </summary>
    Public Sub ClearLicenseAndActivation(Optional ByVal bShowMessage As Boolean = True)
        Settings.DBProps.LicenseKey.Value = ""
        Settings.DBProps.LicenseData.Value = ""
        If bShowMessage Then
            ShowInfo(CType(Nothing, clFormWrapper),
                     _T("ACHTUNG: Ihre Lizenz-Daten enthalten fehlerhafte Eigenschaften. Bitte aktualisieren Sie die Lizenz.", Nothing),
                     _T("Aktivierung zurückgesetzt!", Nothing)
                    )
            ExitApplication()
        End If
    End Sub

    ''' <summary>
    ''' Tries a silent renewal first and opens the renewal dialog only when that returns nothing.
    ''' </summary>
    Public Sub LicenseUpdate()
        If String.IsNullOrEmpty(LicenseTrySilent()) Then frmLicense.ReNewLicense()
    End Sub

    ''' <summary>
    ''' For the product-start task this makes up to three passes that escalate: pass 1 tries silent
    ''' renewal, pass 2 may show the renewal form, pass 3 gives the final verdict. Other tasks only
    ''' compare their stored date, with no server contact.
    ''' </summary>
    Public Function LicenseCheck(nTask As enLicenseTask, bShowUIIfNeeded As Boolean) As enLicense
        If nTask = enLicenseTask.StartAlways Then Return enLicense.enLicValid

        ' Reference day is the later of the local and server date; it is kept across calls and
        ' recalculated only when Date.Today is more than one day past it.
        Static dte As Date = Max(Date.Today, Settings.ServerDate).Date

        If (Date.Today - dte).TotalDays > 1 Then
            dte = Max(Date.Today, Settings.ServerDate).Date
        End If

        If nTask = GetLicenseTaskForProductStart() Then
            Dim nRetryCount As Integer = 0
            ' Each pass increments nRetryCount through Inc; the branches below test its value 1, 2
            ' or 3 to choose the step.
            Do While Inc(nRetryCount, 1) <= 3
                Try
                    ' Tokens Checken
                    Try
                        ' Encrypting a dummy XML proves that the stored key still decrypts with
                        ' the current system token; if it throws, key and data are cleared, which
                        ' by default shows a message and exits.
                        If ActivationExists() Then LicenseRequest("<xml/>")
                    Catch ex As Exception
                        ClearLicenseAndActivation()
                    End Try

                    ' Aktivierung
                    If Not ActivationExists() Then ActivationTrySilent()
                    ' Silent activation comes first; the form appears only when it failed and the
                    ' caller allows UI.
                    If Not ActivationExists() Then If bShowUIIfNeeded Then frmLicense.ShowLicense()

                    ' Lizenz
                    If Not LicenseExists() Then LicenseTrySilent()
                    If Not LicenseExists() Then If bShowUIIfNeeded Then frmLicense.ReNewLicense()

                    ' When no licence data can be read, this pass does nothing more and the loop
                    ' tries again; after three passes the function returns enLicExpired.
                    Dim d = GetLicenseData()
                    If d IsNot Nothing Then
                        ' Days left including today: a date 5 days after dte gives 6, which is
                        ' below the threshold and gives a warning; the same day gives 1; three
                        ' days before gives -2, which is expired; one day before gives 0, which is
                        ' not below zero.
                        Dim i = CInt((d.GetDate(nTask) - dte).TotalDays) + 1
                        ' A due renewal date is handled only on passes 1 and 2; on pass 3 only the
                        ' expiry and warning checks decide.
                        If nRetryCount <= 2 AndAlso d.GetRenewDate <= dte Then ' erneuern
                            If nRetryCount = 1 Then
                                LicenseTrySilent()
                            ElseIf nRetryCount = 2 Then
                                If bShowUIIfNeeded Then frmLicense.ReNewLicense()
                            End If
                        ElseIf i < 0 Then ' abgelaufen
                            If nRetryCount = 1 Then
                                LicenseTrySilent()
                            ElseIf nRetryCount = 2 Then
                                If bShowUIIfNeeded Then frmLicense.ReNewLicense()
                            ElseIf nRetryCount = 3 Then
                                Return enLicense.enLicExpired
                            End If
                        ElseIf i < nLicenseWarningWhenLessThanDays Then ' Warnung
                            If nRetryCount = 1 Then
                                LicenseTrySilent()
                            ElseIf nRetryCount = 2 Then
                                Return enLicense.enLicExpiresSoon
                            End If
                        Else ' alles gut!
                            ' Enough days remain and no renewal is due, so the licence is valid on
                            ' whichever pass reaches here.
                            Return enLicense.enLicValid
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure during a pass clears key and data, which by default shows a
                    ' message and exits.
                    ClearLicenseAndActivation()
                End Try
            Loop
        Else
            Dim d = GetLicenseData()

            If d IsNot Nothing Then
                ' The task's date is compared with the reference day at day level; a task with no
                ' stored date gets the fallback date from GetDate and is reported expired.
                If d.GetDate(nTask) >= dte Then
                    Return enLicense.enLicValid
                Else
                    Return enLicense.enLicExpired
                End If
            End If
        End If

        Return enLicense.enLicExpired
    End Function

    ''' <summary>
    ''' Never shows UI; enLicExpiresSoon counts as positive.
    ''' </summary>
    Public Function LicenseCheckPositive(nTask As enLicenseTask) As Boolean
        Return LicenseCheck(nTask, False) <> enLicense.enLicExpired
    End Function

    ''' <summary>
    ''' Returns the cached client when present; otherwise decrypts key and data, verifies the data
    ''' with CheckXML and caches the parsed client. Any decryption failure is ignored and leads to
    ''' Nothing, as does data that fails the check.
    ''' </summary>
    Public Function GetLicenseData() As LicenseDataClient
        Dim s As LicenseDataClient = gmoLicenseCache.GetCacheEntry(Of LicenseDataClient)("License")

        If s IsNot Nothing Then
            Return s
        Else
            Dim k As clCryptoAPI.clCryptoKey = Nothing
            Dim d As String = Nothing

            Try
                k = New clCryptoAPI.clCryptoKey(clCryptoAPI.DecryptSymmetric(Settings.DBProps.LicenseKey.Value, GetLicSystemToken()))
                d = clCryptoAPI.DecryptSymmetric(Settings.DBProps.LicenseData.Value, GetLicSystemToken)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

            If k IsNot Nothing AndAlso IsNotEmpty(d) AndAlso k.CheckXML(d) Then
                Dim l As LicenseDataClient

                l = LicenseDataClient.Deserialize(d)
                gmoLicenseCache.AddCacheEntry("License", New String() {"93"}, l, False, 300000)
                Return l
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns each distinct non-empty portal name from the licence; with no readable licence the
    ''' list is empty, never Nothing.
    ''' </summary>
    Public Function GetPortalKeys() As List(Of String)
        Dim l = GetLicenseData()

        If l IsNot Nothing Then
            Return l.Portals.Select(Function(portal) portal.Name).Distinct.ToList.Where(Function(strPortalKey) IsNotEmpty(strPortalKey)).ToList
        End If

        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Key for encrypting and decrypting the stored activation key and licence data; an override
    ''' set through SetRemoteDbMasterKeyToken wins over the token built from the current connection.
    ''' </summary>
    Public Function GetLicSystemToken() As String
        If mstrRemoteDbMasterKeyToken IsNot Nothing Then
            Return mstrRemoteDbMasterKeyToken
        End If
        Return CreateLicSystemToken(Settings.DBProps.UID.Value, Settings.Database, Settings.Server)
    End Function

    ''' <summary>
    ''' Each part is URL-encoded, joined with "__" and the whole is lowercased; for example UID
    ''' "A1", database "Main" and server "Srv" give "a1__main__srv".
    ''' </summary>
    Friend Function CreateLicSystemToken(strUID As String, strDB As String, strServer As String) As String
        Return (UrlEncode(strUID) & "__" & UrlEncode(strDB) & "__" & UrlEncode(strServer)).ToLower
    End Function

    Friend Sub SetRemoteDbMasterKeyToken(strValue As String)
        mstrRemoteDbMasterKeyToken = strValue
    End Sub

    ''' <summary>
    ''' Falls back to the session user when no web user is passed. Type "otpsms" needs a mobile
    ''' number and type "otp" needs an e-mail address; other types skip both checks.
    ''' </summary>
    Public Function SendLoginSecMail(strType As String, strCode As String, strUrl As String, strLoginInfos As String, Optional ByVal oUser As clUserWeb = Nothing) As String
        Dim o As clUser = If(oUser, SessionInfo.User)

        If strType = "otpsms" AndAlso IsEmpty(o.TelMobile) Then
            Throw New Exceptions.MimevelException("XL-10001", "Der Benutzer hat keine Mobiltelefonnnummer zum versenden des 2FA-Codes hinterlegt", "User has no mobile phone number to send 2fa code to")
        End If

        If strType = "otp" AndAlso IsEmpty(o.EMail) Then
            Throw New Exceptions.MimevelException("XL-10002", "Der Benutzer hat keine E-Mail-Adresse zum versenden des 2FA-Codes hinterlegt", "User has no e-mail address to send 2fa code to")
        End If

        Dim str As String = <mimevelOtpMail>
                                <To><%= o.EMail %></To>
                                <Mobile><%= o.TelMobile %></Mobile>
                                <User><%= Coalesce(o.LogonUserID) %></User>
                                <Name><%= Coalesce(o.FullName, "mimevelLive User") %></Name>
                                <Lang><%= o.Language %></Lang>
                                <Code><%= strCode %></Code>
                                <Url><%= strUrl %></Url>
                                <Info><%= strLoginInfos %></Info>
                            </mimevelOtpMail>.ToString
        ' Loading the literal into an XmlDocument parses it once more before it is sent; OuterXml
        ' is what gets encrypted.
        Dim d As New XmlDocument

        d.LoadXml(str)

        ' Tries up to nLicenseWarningWhenLessThanDays times (10), waiting 100 ms after each
        ' failure, and returns the first server answer; after the last failure it throws the
        ' localized loginsec error.
        For i = 1 To nLicenseWarningWhenLessThanDays
            Try
                Return RequestWebService(LicenseURL(strType, , "loginsec"), LicenseRequest(d.OuterXml))
            Catch ex As Exception
                System.Threading.Thread.Sleep(100)
            End Try
        Next

        Throw New Exceptions.MimevelException(_T("loginsec_server_could_not_send_data", "Der Sicherheitsserver konnte den Zugangscode nicht versenden. Bitte versuchen Sie es später noch einmal."))
    End Function

    ''' <summary>
    ''' Requests an API key for the given tools; returns the trimmed key or Nothing. An empty tool
    ''' list, an answer that does not start with "xsc" and contain "-", or any exception is logged
    ''' and gives Nothing.
    ''' </summary>
    Public Function CreateApiKey(strName As String, arrTools As IEnumerable(Of String), Optional nDays As Integer = 365, Optional strEnv As String = "live", Optional strEmail As String = "") As String
        Try
            If arrTools Is Nothing OrElse Not arrTools.Any Then
                LogException("mdLicense:CreateApiKey", New Exceptions.MimevelException("LIC-AK02", "no tools supplied", "at least one tool required"))
                Return Nothing
            End If

            ' strName fills both Username and Name; Days is written with invariant culture, so 365
            ' is always sent as "365".
            Dim strXML = <mimevelApiKeyRequest>
                             <Username><%= Coalesce(strName) %></Username>
                             <Email><%= Coalesce(strEmail) %></Email>
                             <Tools><%= String.Join(",", arrTools) %></Tools>
                             <Days><%= nDays.ToString(CultureInfo.InvariantCulture) %></Days>
                             <Env><%= Coalesce(strEnv, "live") %></Env>
                             <Name><%= Coalesce(strName) %></Name>
                         </mimevelApiKeyRequest>.ToString

            ' "&response=text" is appended after the token, so the server's answer is read as
            ' plain text and checked for the key format below.
            Dim str As String = RequestWebService(LicenseURL("ak", , "lic") & "&response=text", LicenseRequest(strXML))
            If IsNotEmpty(str) AndAlso str.StartsWith("xsc") AndAlso str.Contains("-") Then Return str.Trim

            LogException("mdLicense:CreateApiKey", New Exceptions.MimevelException("LIC-AK01", str, str))
        Catch ex As Exception
            LogException("mdLicense:CreateApiKey", ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same request as CreateApiKey, but Username and Email come from the logged-in user in
    ''' mdGlobals and the environment defaults to "prod".
    ''' </summary>
    Public Function CreateServiceApiKey(arrTools As IEnumerable(Of String), strName As String, Optional nDays As Integer = 365, Optional strEnv As String = "prod") As String
        Try
            If arrTools Is Nothing OrElse Not arrTools.Any Then
                LogException("mdLicense:CreateApiKey", New Exceptions.MimevelException("LIC-AK02", "no tools supplied", "at least one tool required"))
                Return Nothing
            End If

            Dim strXML = <mimevelApiKeyRequest>
                             <Username><%= Coalesce(mdGlobals.User.LogonUserID) %></Username>
                             <Email><%= Coalesce(mdGlobals.User.EMail) %></Email>
                             <Tools><%= String.Join(",", arrTools) %></Tools>
                             <Days><%= nDays.ToString(CultureInfo.InvariantCulture) %></Days>
                             <Env><%= Coalesce(strEnv, "prod") %></Env>
                             <Name><%= Coalesce(strName) %></Name>
                         </mimevelApiKeyRequest>.ToString

            Dim str As String = RequestWebService(LicenseURL("ak", , "lic") & "&response=text", LicenseRequest(strXML))
            If IsNotEmpty(str) AndAlso str.StartsWith("xsc") AndAlso str.Contains("-") Then Return str.Trim

            LogException("mdLicense:CreateApiKey", New Exceptions.MimevelException("LIC-AK01", str, str))
        Catch ex As Exception
            LogException("mdLicense:CreateApiKey", ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Licence payload exchanged with the server. Serialize writes every public property, read-only
    ''' ones included, while Deserialize fills only writable ones, so the computed properties are
    ''' sent but never read back.
    ''' </summary>
    Public Class LicenseDataClient
        Sub New()

        End Sub

        Public Property DB As String
        Public Property Server As String
        Public Property UID As String
        Public Property Env As String
        Public Property Query As String

        ''' <summary>
        ''' Dates per task; a task with no entry or a null entry reads as an empty string and as the
        ''' fallback date in GetDate.
        ''' </summary>
        Private dictDates As New Dictionary(Of enLicenseTask, Date?)
        ''' <summary>
        ''' Friend and parameterized, so the reflection in Serialize and Deserialize, which only
        ''' sees public properties, skips it; the public DateN properties carry the dates in the
        ''' XML.
        ''' </summary>
        Default Friend Property Dates(i As enLicenseTask) As String
            Get
                ' Written in invariant "yyyy-MM-ddTHH:mm:ss" form, so the XML looks the same on
                ' every culture.
                Return If(dictDates.ContainsKey(i) AndAlso dictDates(i).HasValue, dictDates(i).Value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture), String.Empty)
            End Get
            Set(strDate As String)
                ' A string that MakedateNullable cannot turn into a date stores an entry that
                ' reads back as empty.
                dictDates(i) = MakedateNullable(strDate, Nothing)
            End Set
        End Property

        ''' <summary>
        ''' A missing date returns a fixed early date, so every expiry comparison treats that task
        ''' as expired.
        ''' </summary>
        Friend Function GetDate(i As enLicenseTask) As Date
            If dictDates.ContainsKey(i) AndAlso dictDates(i).HasValue Then
                Return dictDates(i).Value
            Else
                Return #1900-01-01#
            End If
        End Function

        ''' <summary>
        ''' Each DateN property maps one XML element name to one task; the element name, not the
        ''' enum value, is what travels to the server.
        ''' </summary>
        Public Property Date0 As String
            Get
                Return Dates(enLicenseTask.StartIxbeRen)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartIxbeRen) = value
            End Set
        End Property

        Public Property Date1 As String
            Get
                Return Dates(enLicenseTask.StartIxbeRenProvCalculation)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartIxbeRenProvCalculation) = value
            End Set
        End Property

        Public Property Date2 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRia)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRia) = value
            End Set
        End Property


        Public Property Date3 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingAIFMD)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingAIFMD) = value
            End Set
        End Property

        Public Property Date4 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingBBk)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingBBk) = value
            End Set
        End Property

        Public Property Date5 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingCRS)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingCRS) = value
            End Set
        End Property

        Public Property Date6 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaLiquiPlan)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaLiquiPlan) = value
            End Set
        End Property


        Public Property Date7 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaPortfolio)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaPortfolio) = value
            End Set
        End Property

        Public Property Date8 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaRisk)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaRisk) = value
            End Set
        End Property

        Public Property Date9 As String
            Get
                Return Dates(enLicenseTask.StartMimevelLive)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartMimevelLive) = value
            End Set
        End Property

        Public Property Date10 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingK34)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingK34) = value
            End Set
        End Property

        Public Property Date11 As String
            Get
                Return Dates(enLicenseTask.StartIxbeRenMaterialManagement)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartIxbeRenMaterialManagement) = value
            End Set
        End Property

        Public Property Date12 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingAWZEL)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingAWZEL) = value
            End Set
        End Property


        Public Property Date13 As String
            Get
                Return Dates(enLicenseTask.StartIxbeRenCaseManagement)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartIxbeRenCaseManagement) = value
            End Set
        End Property

        Public Property Date14 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingFATCA)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingFATCA) = value
            End Set
        End Property

        Public Property Date15 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingAUSWI)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingAUSWI) = value
            End Set
        End Property

        Public Property Date16 As String
            Get
                Return Dates(enLicenseTask.StartMimevelOnline)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartMimevelOnline) = value
            End Set
        End Property

        Public Property Date17 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingFSAK)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingFSAK) = value
            End Set
        End Property

        Public Property Date18 As String
            Get
                Return Dates(enLicenseTask.StartOpenDataImport)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartOpenDataImport) = value
            End Set
        End Property
        Public Property Date19 As String
            Get
                Return Dates(enLicenseTask.StartMimevelSign)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartMimevelSign) = value
            End Set
        End Property

        Public Property Date20 As String
            Get
                Return Dates(enLicenseTask.StartTokenSale)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartTokenSale) = value
            End Set
        End Property

        Public Property Date21 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaReportingDac6)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaReportingDac6) = value
            End Set
        End Property
        Public Property Date22 As String
            Get
                Return Dates(enLicenseTask.StartDalmeRiaTaxDeclarationFEIN)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartDalmeRiaTaxDeclarationFEIN) = value
            End Set
        End Property

        Public Property Date23 As String
            Get
                Return Dates(enLicenseTask.StartThirdParties)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartThirdParties) = value
            End Set
        End Property

        Public Property Date24 As String
            Get
                Return Dates(enLicenseTask.StartReportingRegisterOfInformation)
            End Get
            Set(value As String)
                Dates(enLicenseTask.StartReportingRegisterOfInformation) = value
            End Set
        End Property

        ''' <summary>
        ''' Filled from the XML by special cases in Deserialize, not by SetValue.
        ''' </summary>
        Public Property Portals As New List(Of Portal)
        Public Property Apps As New List(Of App)

        ''' <summary>
        ''' Built fresh from the current database properties on each read; since it has no setter,
        ''' it is sent to the server but ignored when parsing.
        ''' </summary>
        ReadOnly Property SystemSettings As List(Of SystemSetting)
            Get
                Return New List(Of SystemSetting) From {
                              New SystemSetting(Settings.DBProps.UseCentralEvents.GetName, MakeText(Settings.DBProps.UseCentralEvents.Value)),
                              New SystemSetting(Settings.DBProps.UseNewAddresses.GetName, MakeText(Settings.DBProps.UseNewAddresses.Value)),
                              New SystemSetting(Settings.DBProps.UseNewBankAccounts.GetName, MakeText(Settings.DBProps.UseNewBankAccounts.Value)),
                              New SystemSetting(Settings.DBProps.UseNewBankAccountUsage.GetName, MakeText(Settings.DBProps.UseNewBankAccountUsage.Value)),
                              New SystemSetting(Settings.DBProps.UseNewCalculation.GetName, MakeText(Settings.DBProps.UseNewCalculation.Value)),
                              New SystemSetting(Settings.DBProps.UseNewFondsCosts.GetName, MakeText(Settings.DBProps.UseNewFondsCosts.Value)),
                              New SystemSetting(Settings.DBProps.UseNewQueryDesigner.GetName, MakeText(Settings.DBProps.UseNewQueryDesigner.Value))}
            End Get
        End Property

        Public Property ForceRenew As String
        Public Property UpdateType As String
        Public Property Claims As String
        Public Property Timestamp As String
        Public Property DownloadableVersion As String

        Public Property ConfigurationApiKey As String
        Public Property ConfigurationApiUrl As String

        Public Property PackageApiKey As String
        Public Property PackageApiUrl As String

        Public Property SoftwareName As String


        ''' <summary>
        ''' Renewal is due at Timestamp plus the number in ForceRenew, with the last letter as unit:
        ''' "m" minutes, "D" days, "M" months; for example "3D" gives Timestamp plus three days. Any
        ''' other ending returns Timestamp itself.
        ''' </summary>
        Overloads Function GetRenewDate() As Date
            Dim d As Date = MakeDate(Timestamp, Nothing)
            Dim n As Integer = MakeInt(clStrUtil.StripChar(ForceRenew, "0123456789", True))

            If ForceRenew.EndsWith("m"c) Then
                Return d.AddMinutes(n)
            ElseIf ForceRenew.EndsWith("D"c) Then
                Return d.AddDays(n)
            ElseIf ForceRenew.EndsWith("M"c) Then
                Return d.AddMonths(n)
            Else
                Return d
            End If
        End Function

        ''' <summary>
        ''' Fractional days since Timestamp, measured against the local clock.
        ''' </summary>
        Public Function GetLicenseAgeInDays() As Double
            Return (Now - MakeDate(Timestamp, Nothing)).TotalDays
        End Function

        Public ReadOnly Property Products As String
            Get
                Return String.Join(";", Settings.Products)
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                Return GetMyVersion(False)
            End Get
        End Property

        Public ReadOnly Property SQLVersion As String
            Get
                Return Settings.LicenseSQLVersion
            End Get
        End Property

        ''' <summary>
        ''' Query names a setting that supplies the licence value; an empty Query gives 0.
        ''' </summary>
        Public ReadOnly Property LicenseValue As Decimal
            Get
                If String.IsNullOrEmpty(Query) Then Return 0
                Return mdGlobals.Settings(Query)
            End Get
        End Property

        Public ReadOnly Property LicenseValueContracts As Integer
            Get
                Return Settings.LicenseValueContracts
            End Get
        End Property
        Public ReadOnly Property LicenseValueVolume As Integer
            Get
                Return Settings.LicenseValueVolume
            End Get
        End Property

        Public ReadOnly Property Username As String
            Get
                Return GetUserNameWithDomain()
            End Get
        End Property

        ''' <summary>
        ''' True only when database, server and UID all equal the current connection, which shows
        ''' whether this licence belongs to the connected system.
        ''' </summary>
        Friend Function CheckTokens() As Boolean
            Return DB = Settings.Database AndAlso Server = Settings.Server AndAlso UID = Settings.DBProps.UID.Value
        End Function

        ''' <summary>
        ''' Environment is read only when the settings and their DBProps exist; the lines above use
        ''' them without that check.
        ''' </summary>
        Friend Sub FillTokens()
            DB = Settings.Database
            Server = Settings.Server
            UID = Settings.DBProps.UID.Value
            SoftwareName = mdGlobals.SoftwareName

            If Settings?.DBProps IsNot Nothing Then
                Env = Settings.DBProps.Environment.ToString
            End If
        End Sub

        ''' <summary>
        ''' A document that cannot be parsed is ignored, leaving an empty document, so the result is
        ''' a client with default values rather than an exception.
        ''' </summary>
        Friend Shared Function Deserialize(strXML As String) As LicenseDataClient
            Dim d As New XmlDocument

            Try
                d.LoadXml(strXML)
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try

            Dim l As New LicenseDataClient

            For Each p In l.GetType.GetProperties
                If p.CanWrite Then
                    ' GetElementsByTagName searches the whole document, so the first element with
                    ' the property's name at any depth supplies the value.
                    Dim n As XmlNodeList = d.GetElementsByTagName(p.Name)
                    If n.Count Then
                        If p.Name = "Apps" Then
                            ' Each child element becomes one App: its element name is the key, the
                            ' "custom" attribute and the inner text give the date through
                            ' DateString.
                            For Each m As XmlElement In n(0).ChildNodes
                                Dim x As App = New App With {.Key = m.Name, .Custom = m.GetAttribute("custom"), .DateString = m.InnerText}
                                l.Apps.Add(x)
                            Next
                        ElseIf p.Name = "Portals" Then
                            For Each m As XmlElement In n(0).ChildNodes
                                Dim x As Portal = New Portal With {.Url = m.GetAttribute("url"),
                                                                  .AlternativeUrl = m.GetAttribute("alturl"),
                                                                  .Name = m.InnerText,
                                                                  .Environment = m.GetAttribute("env"),
                                                                  .Type = m.GetAttribute("type")}
                                l.Portals.Add(x)
                            Next
                        Else
                            ' All other writable public properties are strings, so the raw inner
                            ' text can be assigned directly.
                            p.SetValue(l, n(0).InnerText, Nothing)
                        End If
                    End If
                End If
            Next

            Return l
        End Function

        ''' <summary>
        ''' Writes one element per public property under the root mimevelLicenseData; the lists get
        ''' child elements, everything else its text value.
        ''' </summary>
        Friend Function Serialize() As String
            Dim d As New XmlDocument

            d.LoadXml("<mimevelLicenseData/>")

            For Each p In Me.GetType.GetProperties
                Dim e = d.CreateElement(p.Name)

                If p.Name = "Apps" Then
                    For Each ap In Apps
                        Dim n = d.CreateElement(ap.Key)

                        If IsNotEmpty(ap.Custom) Then
                            n.SetAttribute("custom", ap.Custom)
                        End If
                        n.InnerText = MakeText(ap.DateString)
                        ' Apps with no date are left out, so they come back absent after a round
                        ' trip.
                        If IsNotEmpty(n.InnerText) Then e.AppendChild(n)
                    Next
                ElseIf p.Name = "SystemSettings" Then
                    For Each ap In SystemSettings
                        Dim n = d.CreateElement(ap.Key)

                        n.InnerText = MakeText(ap.Value)
                        If IsNotEmpty(n.InnerText) Then e.AppendChild(n)
                    Next
                ElseIf p.Name = "Portals" Then
                    For Each pr In Portals
                        ' Only portals with both a name and a URL are written; the others are
                        ' dropped silently.
                        If IsNotEmpty(pr.Name) AndAlso IsNotEmpty(pr.Url) Then
                            Dim n = d.CreateElement("Portal")

                            n.InnerText = MakeText(pr.Name)
                            n.SetAttribute("url", pr.Url)
                            n.SetAttribute("alturl", pr.AlternativeUrl)
                            n.SetAttribute("env", pr.Environment)
                            n.SetAttribute("type", pr.Type)
                            e.AppendChild(n)
                        End If
                    Next
                Else
                    e.InnerText = MakeText(p.GetValue(Me, Nothing))
                End If

                d.DocumentElement.AppendChild(e)
            Next

            Return d.OuterXml
        End Function

        ''' <summary>
        ''' Finds the first App whose key, with "ANY" and "_" turned into "*", matches AppName
        ''' through Like; for example key "REP_ANY" becomes "REP**" and matches any name starting
        ''' with "REP". The app is licensed while its date is not before the reference day.
        ''' </summary>
        Public Function AppHasLicense(AppName As String) As Boolean
            ' Static local of an instance method, so each client fixes its reference day on the
            ' first call and keeps it.
            Static t As Date = Max(Date.Today, Settings.ServerDate).Date

            Dim v = Apps.Find(Function(ai) AppName Like ai.Key.Replace("ANY", "*").Replace("_", "*"))
            If v IsNot Nothing Then
                If v.DateValue.HasValue Then
                    ' Same day-count rule as LicenseCheck: a date equal to t gives 1 and passes,
                    ' one day earlier gives 0 and fails.
                    Return CInt((v.DateValue.Value - t).TotalDays) + 1 > 0
                End If
            End If

            Return False
        End Function

        Public Class Portal
            Public Property Name As String
            Public Property Url As String
            Public Property AlternativeUrl As String
            Public Property Environment As String
            Public Property Type As String
        End Class

        ''' <summary>
        ''' DateString is the text form used in the XML; DateValue holds the parsed date that
        ''' AppHasLicense compares.
        ''' </summary>
        Public Class App
            Public Property Key As String
            Public Property Custom As String
            Public Property DateValue As Date?

            Public Property DateString As String
                Get
                    Return If(DateValue.HasValue, DateValue.Value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture), String.Empty)
                End Get
                Set(value As String)
                    DateValue = MakedateNullable(value, Nothing)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Key and value pair that Serialize writes as a child element named after the key.
        ''' </summary>
        Public Class SystemSetting
            Public Sub New()

            End Sub

            Public Sub New(strKey As String, strValue As String)
                Me.Key = strKey
                Me.Value = strValue
            End Sub

            Public Property Key As String
            Public Property Value As String
        End Class

    End Class

End Module

Partial Public Class clSettings
    ''' <summary>Base address of the licence server; the settings file may point it elsewhere.</summary>
    Public ReadOnly Property LicenseServerUrl As String
        Get
            ' LicenseURL and ActivationURL append the service path directly after this value, so
            ' it has to end with a slash.
            Return LoadSetting("LicenseServerUrl", "https://lic.example/")
        End Get
    End Property
End Class
