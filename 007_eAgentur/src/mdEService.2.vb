Option Compare Text

Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json.Linq

Partial Public Module mdEService

  Friend Function GetProxy(oUri As Uri) As IWebProxy
    If Settings.DBProps Is Nothing Then
      Return New WebProxy()
    End If
    ' GetProxy(Nothing) is never excluded, because IsProxyExcludedUri returns False for Nothing; a
    ' configured proxy then applies to every host.
    Dim arrProxyServer = MakeText(Settings.DBProps.ProxyServer.Value).Split(":"c)
    Dim iPort As Integer

    ' ProxyServer is read as host:port, optionally followed by :user:password. A port that does
    ' not parse stays 0.
    If arrProxyServer.Length >= 2 AndAlso Not IsProxyExcludedUri(oUri) Then
      Integer.TryParse(arrProxyServer(1), iPort)

      ' use proxy
      Dim sProxy = New WebProxy(arrProxyServer(0), iPort)

      If arrProxyServer.Length >= 4 Then
        ' use credentials
        sProxy.Credentials = New NetworkCredential(arrProxyServer(2), arrProxyServer(3))
      Else
        ' use default credentials
        sProxy.Credentials = CredentialCache.DefaultCredentials
      End If

      Return sProxy

    Else
      ' The single word "default" returns Nothing, so callers leave their client's own default
      ' proxy untouched.
      If arrProxyServer.Length = 1 AndAlso arrProxyServer(0) = "default" Then
        ' use default
        Return Nothing
      End If
      ' bypass proxy
      Return New WebProxy()
    End If

  End Function

  Friend Function IsProxyExcludedUri(oUri As Uri) As Boolean
    If oUri Is Nothing Then Return False

    Dim arrProxyExclusions = Settings.DBProps.ProxyExclusions

    ' Entries are "host" or "host:port". On a port mismatch the search goes on with the next
    ' entries for the same host.
    For Each strHostname In arrProxyExclusions
      Dim nparts As String() = strHostname.Split(":"c)
      ' String.Equals compares ordinally, so the host must match the entry's case exactly.
      If oUri.Host.Equals(nparts(0)) Then
        ' full match including port
        If nparts.Length > 1 Then
          If oUri.Port <> MakeInt(nparts(1)) Then
            Continue For
          End If
        End If
        ' no port spezified so no proxy for the server
        Return True
      End If
    Next

    Return False
  End Function

  ''' <summary> Factory Method </summary>
  ''' <param name="strUrl"></param>
  ''' <returns></returns>
  ''' <remarks>deprecated, use CreateHttpClient() instead</remarks>
  <Obsolete("Use CreateHttpClient() instead of WebRequest ")>
  Public Function CreateWebRequest(strUrl As String) As WebRequest
    Dim oReq As WebRequest = WebRequest.Create(strUrl)
    Dim oProxy = GetProxy(New Uri(strUrl))
    If Not oProxy Is Nothing Then
      oReq.Proxy = oProxy
    End If
    Return oReq
  End Function

  ''' <summary> Factory Method </summary>
  ''' <param name="strUrl"></param>
  ''' <returns></returns>
  ''' <remarks>deprecated, use CreateHttpClient() instead</remarks>
  <Obsolete("Use CreateHttpClient() instead of WebRequest ")>
  Public Function CreateHttpWebRequest(strUrl As String) As HttpWebRequest
    Dim url = New Uri(strUrl)
    Dim strOriginalHost = url.Host
    Dim strReplacementHost As String = LookupDnsHostOverride(strOriginalHost)
    If IsNotEmpty(strReplacementHost) Then
      url = New Uri(New Uri(url.Scheme & "://" & strReplacementHost), url.MakeRelativeUri(New Uri(url.Scheme & "://" & url.Host)))
    End If
    Dim oReq = TryCast(CreateWebRequest(strUrl), HttpWebRequest)
    If IsNotEmpty(strReplacementHost) Then
      ' This host property is extremely important to set here, otherwise 
      ' the original dns name of the host is set from the original url that
      ' should NOT change!
      oReq.Host = strOriginalHost
    End If

    oReq.UserAgent = SoftwareName
    Return oReq
  End Function

  Private dso As HttpClientHandler

  Public Function CreateHttpClient(Optional nTimeoutSeconds As Integer = 60) As HttpClient
    ' NOTE: 
    ' It's important to use same handler between multiple requests
    ' See https://learn.microsoft.com/en-us/dotnet/api/system.net.http.httpclient?view=net-6.0#remarks
    If dso Is Nothing Then
      dso = New HttpClientHandler()

      Dim oProxy = GetProxy(Nothing)
      If Not oProxy Is Nothing Then
        dso.Proxy = oProxy
      End If
    End If
    ' False keeps the shared handler alive when this client is disposed.
    Dim oReq = New HttpClient(dso, False)
    ' HttpClient rejects a zero or negative timeout; 60 gives one minute.
    oReq.Timeout = New TimeSpan(0, 0, nTimeoutSeconds)
    Return oReq
  End Function

  Private Function LookupDnsHostOverride(host As String) As String
    Dim arrHostOverrides = Settings.DBProps.WebHostOverrides
    For Each strOverride In arrHostOverrides
      ' Overrides have the form host=replacement. The prefix match ignores case, and the first
      ' match wins.
      If strOverride.StartsWithCI(host & "=") Then
        Return strOverride.Split("="c)(1)
      End If
    Next
    Return Nothing
  End Function

  Public Function CreateWebClient() As WebClient
    Dim oReq = New WebClient()
    Dim oProxy = GetProxy(Nothing)
    If Not oProxy Is Nothing Then
      oReq.Proxy = oProxy
    End If
    Return oReq
  End Function

  Friend Function GetWebServerAddress() As String
    If Settings.DBProps.WebServerAddress.Value.ContainsCI("www.vendorhost") Then
      ' replace the default host with my configured uid
      Settings.DBProps.WebServerAddress.Value = Settings.DBProps.WebServerAddress.Value.Replace("www.vendorhost", Settings.DBProps.UID.StringValue & "-webstack.vendorhost.example")
    End If
    ' The trailing slash is trimmed so callers can append "/path".
    Return Settings.DBProps.WebServerAddress.Value.TrimEnd("/"c)
  End Function

  Friend Function GetMimevelLiveServerAddress(Optional strService As String = Nothing) As String
    Dim sUrl As String = Settings.DBProps.MimevelLiveServerAddress.Value.TrimEnd("/"c)
    If IsNotEmpty(strService) Then
      sUrl &= "/" & strService.TrimStart("/"c)
    End If
    Return sUrl
  End Function

  Friend Function GetXmltransferUrl(Optional strService As String = Nothing) As String
    Dim sUrl As String
    If clSyncSystem.SyncServerIsMimevelLive Then
      sUrl = GetMimevelLiveServerAddress(MimevelLiveXMLTransferApplication)
    Else
      sUrl = GetWebServerAddress() & "/xmltransfer"
    End If
    If IsNotEmpty(strService) Then
      ' For example, service "/status" on the non-live server gives address &
      ' "/xmltransfer/status".
      sUrl &= "/" & strService.TrimStart("/"c)
    End If
    Return sUrl
  End Function

  Private Function GetMWServerAddress() As String
    Return Settings.DBProps.WebServerAddressMiddleware.Value.TrimEnd("/"c)
  End Function

  Private Function GetMWServerAddress(strPath As String) As String
    ' This keeps exactly one slash between base and path; for example "api" becomes base & "/api".
    If Not strPath.StartsWith("/"c) Then
      strPath = "/" & strPath
    End If
    Return GetMWServerAddress() & strPath
  End Function

  Public Function GenerateActivationCode() As String
    ' The call gives 5 uppercase, 5 lowercase and 5 digits, shuffled into 15 characters, minus the
    ' configured exclude characters.
    Return GenerateRandomPassword(5, 5, 5, 0, MakeText(Settings.DBProps.ActivationCodeExcludeChars.Value).ToCharArray())
    ' Bei der Generierung des Aktivierungscodes kommt es je nach Schriftart manchmal zu Verwechslungen
    ' CH-CK, I-l, G-q, 1-l, 1-I, v-y
  End Function

  Public Function GenerateRandomPassword(UpperCaseChars As Short, LowerCaseChars As Short, NumericChars As Short, SpecialSignChars As Short, Optional arrExcludeChars As Char() = Nothing) As String
    Dim nLoop As Integer
    Dim strPassword As String
    Dim strCode As String
    Dim strLeft As String
    Dim nCounter As Integer

    If arrExcludeChars Is Nothing Then
      arrExcludeChars = {}
    End If

    strPassword = ""

    nCounter = 0
    For nLoop = 1 To UpperCaseChars
      ' Mid is 1-based and GetInt32 excludes its upper bound, so the +1 yields every position from
      ' 1 to Len. The sets leave out J, M, Q and W, and digit 0.
      strPassword = strPassword & Mid("ABCDEFGHIKLNOPRSTUVXYZ", GetRandomInt32(1, Len("ABCDEFGHIKLNOPRSTUVXYZ") + 1), 1)
      If strPassword.EndsWithAnyOf(arrExcludeChars) Then
        strPassword = strPassword.Substring(0, strPassword.Length - 1)
        ' The excluded character is removed and the loop counter is stepped back, so the same slot
        ' is drawn again.
        nLoop -= 1
        nCounter += 1
      End If
      ' nCounter is shared by all four groups. More than 10,000 rejected draws in total throws,
      ' which also ends the loop when a whole set is excluded.
      If nCounter > 10000 Then
        ' to much exclude chars
        Throw New mimevel.common.Exceptions.MimevelException("Too much exclude chars in argument arrExcludeChars")
      End If
    Next nLoop

    For nLoop = 1 To LowerCaseChars
      strPassword = strPassword & Mid("abcdefghiklnoprstuvxyz", GetRandomInt32(1, Len("abcdefghiklnoprstuvxyz") + 1), 1)
      If strPassword.EndsWithAnyOf(arrExcludeChars) Then
        strPassword = strPassword.Substring(0, strPassword.Length - 1)
        nLoop -= 1
        nCounter += 1
      End If
      If nCounter > 10000 Then
        ' to much exclude chars
        Throw New mimevel.common.Exceptions.MimevelException("Too much exclude chars in argument arrExcludeChars")
      End If
    Next nLoop

    For nLoop = 1 To NumericChars
      strPassword = strPassword & Mid("123456789", GetRandomInt32(1, Len("123456789") + 1), 1)
      If strPassword.EndsWithAnyOf(arrExcludeChars) Then
        strPassword = strPassword.Substring(0, strPassword.Length - 1)
        nLoop -= 1
        nCounter += 1
      End If
      If nCounter > 10000 Then
        ' to much exclude chars
        Throw New mimevel.common.Exceptions.MimevelException("Too much exclude chars in argument arrExcludeChars")
      End If
    Next nLoop

    For nLoop = 1 To SpecialSignChars
      strPassword = strPassword & Mid("!#$%&*-+.", GetRandomInt32(1, Len("!#$%&*-+.") + 1), 1)
      If strPassword.EndsWithAnyOf(arrExcludeChars) Then
        strPassword = strPassword.Substring(0, strPassword.Length - 1)
        nLoop -= 1
        nCounter += 1
      End If
      If nCounter > 10000 Then
        ' to much exclude chars
        Throw New mimevel.common.Exceptions.MimevelException("Too much exclude chars in argument arrExcludeChars")
      End If
    Next nLoop

    strCode = ""
    ' Characters are taken out at random positions one by one, so the result is a random order
    ' rather than upper, then lower, then digits, then specials.
    Do While Len(strPassword) > 0
      nLoop = GetRandomInt32(1, Len(strPassword) + 1)
      strCode = strCode & Mid(strPassword, nLoop, 1)
      strLeft = ""
      If nLoop > 1 Then
        strLeft = Left(strPassword, nLoop - 1)
      End If
      ' When the last character was picked, nothing follows it to append.
      If Not (nLoop >= Len(strPassword)) Then
        strLeft = strLeft & Mid(strPassword, nLoop + 1)
      End If

      strPassword = strLeft
    Loop

    Return strCode
  End Function

  Public Function IsValidPassword(strPassword As String, nMinLength As Integer, bUppercase As Boolean, bNumber As Boolean, bSpecialChar As Boolean) As Boolean
    ' Null or empty fails even when nMinLength is 0.
    If String.IsNullOrEmpty(strPassword) Then
      Return False
    End If

    If strPassword.Length < nMinLength Then
      Return False
    End If

    ' bUppercase demands a lowercase letter as well as an uppercase one.
    If bUppercase AndAlso Not RegularExpressions.Regex.IsMatch(strPassword, "[a-z]") Then
      Return False
    End If

    If bUppercase AndAlso Not RegularExpressions.Regex.IsMatch(strPassword, "[A-Z]") Then
      Return False
    End If

    If bNumber AndAlso Not RegularExpressions.Regex.IsMatch(strPassword, "[0-9]") Then
      Return False
    End If

    ' Anything outside ASCII letters and digits counts as special, including spaces and umlauts.
    If bSpecialChar AndAlso Not RegularExpressions.Regex.IsMatch(strPassword, "[^a-zA-Z0-9]") Then
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' adressinformationen für eine textuelle adressangabe aus dem internet beziehen
  ''' </summary>
  ''' <param name="strSearch">volle adressangabe</param>
  ''' <returns>adressinformationen</returns>
  Public Function GetGeoCoding(strSearch As String) As clGeoCodeAnswer
    strSearch = MakeText(strSearch).Trim

    ' Input of one character or less returns status -1 without any request.
    If strSearch.Length <= 1 Then
      Return New clGeoCodeAnswer With {.Status = -1}
    End If

    If Settings.DBProps.GeoCodingProvider.Value.EqualsCI("GOOGLE") Then
      Return GetGeoCodingGoogle(strSearch)
    End If

    If Settings.DBProps.GeoCodingProvider.Value.EqualsCI("KOMOOT") Then
      ' code was actually removed,
      ' mapped to new code
      Settings.DBProps.GeoCodingProvider.Value = "Graphhopper"
    End If

    If Settings.DBProps.GeoCodingProvider.Value.EqualsCI("GRAPHHOPPER") Then
      Return GetGeoCodingGraphhopper(strSearch)
    End If


    ' An unknown provider name throws instead of returning a status.
    Throw New mimevel.common.Exceptions.MimevelException(_TF("Der GeoProvider ""{0}"" ist nicht bekannt.", Settings.DBProps.GeoCodingProvider))

  End Function

  ''' <summary>
  ''' adressinformationen für eine textuelle adressangabe aus dem internet beziehen
  ''' </summary>
  ''' <param name="strSearch">volle adressangabe</param>
  ''' <returns>adressinformationen</returns>
  Public Function GetGeoCodingGoogle(strSearch As String) As clGeoCodeAnswer
    Dim strUrl As String = "https://maps.googleapis.com/maps/api/geocode/xml?" & "sensor=false" & "&address=" & UrlEncode(strSearch, System.Text.Encoding.UTF8) & "&key=" & Settings.DBProps.GoogleMapsKey.GetDefaultValue
    Dim oAnswer As New clGeoCodeAnswer()
    Dim oResult As Object
    ' Status stays -1 for an empty answer or any exception; otherwise it is 200 for "OK" and 600
    ' for every other service status.
    oAnswer.Status = -1

    Try
      Dim doc As New XmlDocument()
      Dim oHeadersToAdd As New Dictionary(Of String, String)
      oHeadersToAdd.Add("Accept-Language", "de-DE")
      Dim strContent = clInetTransfer.GetPage(strUrl, oHeadersToAdd, False)
      If String.IsNullOrEmpty(strContent) Then
        Return oAnswer
      End If
      doc.LoadXml(strContent)
      oResult = doc.GetElementsByTagName("status").Item(0).InnerText
      oAnswer.Status = If(MakeText(oResult) = "OK", 200, 600)
      If oAnswer.Status <> 200 Then Return oAnswer

      If doc.GetElementsByTagName("formatted_address").Count > 0 Then
        oAnswer.FullAddress = doc.GetElementsByTagName("formatted_address")(0).InnerXml
      End If

      ' Components of every result in the document are visited, and a later one of the same type
      ' overwrites an earlier one. Only the first type element of a component decides its field.
      For Each oAddressTag As System.Xml.XmlNode In doc.GetElementsByTagName("address_component")
        If oAddressTag.SelectNodes("type").Count = 0 Then Continue For
        Dim strType As String = oAddressTag.SelectNodes("type")(0).InnerXml
        Dim strValueLong As String = oAddressTag.SelectNodes("long_name")(0).InnerXml
        Dim strValueShort As String = oAddressTag.SelectNodes("short_name")(0).InnerXml
        Select Case strType
          Case "country"
            ' BOS Code
            oAnswer.Country = strValueShort
            ' for future use
            oAnswer.CountryName = strValueLong
          Case "administrative_area_level_1"
            oAnswer.AdministrativeArea = strValueLong
          Case "administrative_area_level_3"
            oAnswer.SubAdministrativeArea = strValueLong
          Case "locality"
            oAnswer.Town = strValueLong
          Case "route"
            oAnswer.StreetName = strValueLong
          Case "street_number"
            ' Lowercasing turns a number such as "12A" into "12a", the same as the Graphhopper
            ' path.
            oAnswer.StreetNumber = strValueLong.ToLower
          Case "postal_code"
            oAnswer.Zip = strValueLong
        End Select
      Next

      ' Coordinate errors are caught separately so the address fields already read are still
      ' returned.
      Try
        If doc.GetElementsByTagName("location").Count > 0 Then
          Dim LocationTag As System.Xml.XmlNode = doc.GetElementsByTagName("location")(0)
          oAnswer.SetCoordinates(LocationTag.SelectNodes("lat")(0).InnerXml, LocationTag.SelectNodes("lng")(0).InnerXml)
        End If
      Catch ex As Exception
        SilentlyIgnoreException(ex)
      End Try

    Catch ex As Exception
      SilentlyIgnoreException(ex)
    End Try

    Return oAnswer
  End Function

  Public Function GetGeoCodingGraphhopper(strSearch As String) As clGeoCodeAnswer
    ' High Performance Routing Engine for OpenStreetMap
    ' website  https://www.graphhopper.com/
    ' docs     https://graphhopper.com/api/1/docs/geocoding/

    Const GRAPHHOPPER_PRIVATE_API_KEY = "<GRAPHHOPPER_API_KEY>"

    Dim url = "https://graphhopper.com/api/1/geocode?q=" & UrlEncode(strSearch, System.Text.Encoding.UTF8) & "&locale=de" & "&key=" & GRAPHHOPPER_PRIVATE_API_KEY

    Dim oAnswer As New clGeoCodeAnswer()
    oAnswer.Status = -1
    Dim oResult As JObject

    Try
      Dim oHeadersToAdd As New Dictionary(Of String, String)
      oHeadersToAdd.Add("Accept-Language", "de-DE")
      Dim strContent = clInetTransfer.GetPage(url, oHeadersToAdd, False)
      If String.IsNullOrEmpty(strContent) Then
        Return oAnswer
      End If
      oResult = JObject.Parse(strContent)
      ' Status is 200 before the first hit is read; an empty hits list ends in the catch with
      ' status 200 and no address fields.
      oAnswer.Status = 200

      Dim oMeta = CType(oResult("hits")(0), JObject)

      oAnswer.CountryName = MakeText(oMeta("country"))
      oAnswer.AdministrativeArea = MakeText(oMeta("state"))
      ' During restructuring Graphhopper moved the info
      ' district from 'city' to 'district'. So the 'city'
      ' entry now contains a district and the district
      ' contains the city.
      '
      ' https://www.quora.com/On-the-wikipedia-page-for-clyde-new-Jersey-it-says-it-is-both-a-city-and-a-district-How-is-that-possible
      '
      ' <quote>
      ' The term district has different meanings in different countries. In British English district is an official land term used to define area.
      '         In the US I've never heard of the land area term district used.  Most people refer to the district in England as a single town or city.
      '         The USPS terms district refers to a postal delivery district not a land area term.
      '    . . . .
      ' Alternate meaning of these terms.
      ' land area term, borough is a smaller part of a city, district is part of a village,
      '         city is a densely populated area
      ' USPS delivery locations, address refers to a specific location listed for postal delivery
      '         district is a city delivery route
      '         city is a collection of districts with a single set of non-repeating post-code numbers
      ' </quote>
      oAnswer.Town = MakeText(oMeta("city"))
      oAnswer.StreetName = MakeText(oMeta("street"))
      oAnswer.StreetNumber = MakeText(oMeta("housenumber")).ToLower
      oAnswer.Zip = MakeText(oMeta("postcode"))
      ' A missing point throws after the text fields are set, so those stay filled while the
      ' coordinates do not.
      oAnswer.Longitude = oMeta("point").Value(Of Double)("lng")
      oAnswer.Latitude = oMeta("point").Value(Of Double)("lat")

      ' For example: "Hauptstraße 5, 12345 Musterstadt, Deutschland".
      oAnswer.FullAddress = $"{oAnswer.StreetName} {oAnswer.StreetNumber}, {oAnswer.Zip} {oAnswer.Town}, {oAnswer.CountryName}"

    Catch ex As Exception
      SilentlyIgnoreException(ex)
    End Try

    Return oAnswer
  End Function

  Public Function UrlEncode(strUrl As String) As String
    Return UrlEncode(strUrl, System.Text.Encoding.UTF8)
  End Function

  ''' <summary>
  ''' This is a replacement for HttpUtility.UrlEncode
  ''' that returns the encoded url with uppercase letters
  ''' for hex codes in contrast to lower case letters.
  ''' </summary>
  ''' <param name="strUrl"></param>
  ''' <param name="encoding"></param>
  ''' <returns></returns>
  Public Function UrlEncode(strUrl As String, encoding As System.Text.Encoding) As String
    Dim strReturn As String = ""
    Dim strCompliantChars = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRTSUVWXYZ0123456789-,."
    For Each ch As Char In strUrl
      ' Only ASCII letters, digits, "-", "," and "." pass through; a space becomes %20, not "+".
      If strCompliantChars.Contains(ch) Then
        strReturn &= ch
      Else
        For Each b As Byte In encoding.GetBytes(ch)
          ' Each byte of the character's encoding becomes %XX. Hex is uppercase, and PadLeft turns
          ' 10 into "0A"; "ä" in UTF-8 gives %C3%A4.
          strReturn &= "%" & Hex(b).PadLeft(2, "0"c) ' as uppercase
        Next
      End If
    Next
    Return strReturn
  End Function

  Public Function UrlDecode(strUrl As String, encoding As System.Text.Encoding) As String
    Dim arrParts = strUrl.Split({"%"c}, StringSplitOptions.RemoveEmptyEntries)
    ' Element 0 is the text before the first %; each later part starts with two hex digits, which
    ' are decoded and put back before the rest of the part.
    For i = 1 To arrParts.GetUpperBound(0)
      arrParts(i) = New String(encoding.GetChars(clBLOB.FromHex(arrParts(i).Left(2)))) & arrParts(i).Substring(2)
    Next
    Return String.Join("", arrParts)
  End Function

  Public Function GetCounterValueFromMiddleware(strOwner As String, strTableID As String) As String
    Return GetCounterValueFromMiddleware(strOwner, strTableID, "")
  End Function

  Friend Function GetCounterValueFromMiddleware(strOwner As String, strTableID As String, strPattern As String) As String
    If clSyncSystem.SyncServerIsMimevelLive Then
      ' The live sync server's counter has no pattern support, so a pattern throws instead of
      ' being ignored.
      If IsNotEmpty(strPattern) Then
        Throw New NotImplementedException("patterns are not implemented for xpectolive xmltransfer webcounter")
      End If
      Return MimevelLiveClient.NextWebCounterValue(strOwner, strTableID)
    End If

    Dim strUrl = GetMWServerAddress() & "/eAgenturMW/NextObjectId/" & strOwner & "/table:" & strTableID & "/mode:immediate"


    If IsNotEmpty(strPattern) Then
      strUrl &= "/pattern:" & UrlEncode(strPattern)
    End If

    Dim strReturn As String = MakeText(clInetTransfer.GetPage(strUrl))

    ' Wertzuweisung oeffnen
    Dim blOK As Boolean = False
    Dim strID As String = Nothing

    ' STRING nach Zeichenfolgen auftrennen
    Dim arrStrings = strReturn.Split("{"c, "}"c, ","c)

    ' jede Zeichenfolge auftrennen
    For Each strElement As String In arrStrings
      strElement = strElement.Trim
      If strElement.Contains(":") Then
        Dim arrElement() As String = mdTools.ParamSplit(strElement, ":")

        If arrElement.Length >= 2 Then
          ' feldname muss mind 3 zeichen haben
          ' feldwert muss mind 3 zeichen haben
          If arrElement(0).Length >= 3 AndAlso arrElement(1).Length >= 3 Then
            Dim strValue As String = arrElement(1)

            Select Case arrElement(0).ToLower()
              Case """id"""
                strID = strValue.Substring(1, strValue.Length - 2)
              Case """ok"""
                blOK = MakeBool(strValue)
            End Select
          End If
        End If
      End If
    Next

    ' Both a non-empty id and ok true are required; otherwise the raw answer is put into the
    ' exception text.
    If mdTools.IsNotEmpty(strID) AndAlso blOK Then
      Return strID
    End If

    Throw New mimevel.common.Exceptions.MimevelException("mdEService:GetCounterValueFromMiddleware: Der Abruf der neuen Nummer vom Middlewareserver hat nicht geklappt. Ergebnis:" & strReturn)

  End Function

  ''' <summary>
  ''' downloads a webstack document to a archive file; if the file exists the archiveindex will be updated
  ''' </summary>
  ''' <param name="oDataBlock"></param>
  ''' <param name="ri"></param>
  ''' <param name="strSavePath">archive path to store the file; updated with generated archive filestore filename</param>
  ''' <returns>if true the file has been downloaded</returns>
  Public Function DownloadWebDocument(oDataBlock As clDataBlock, ri As clRowIdentifier, Optional ByRef strSavePath As String = Nothing, Optional ByVal oProgressCallback As clProgressCallback = Nothing) As Boolean
    Return DownloadWebDocument(oDataBlock, ri.Key, ri.Owner, ri.TableID, strSavePath, oProgressCallback)
  End Function

  Public Function DownloadWebDocument(oDataBlock As clDataBlock, strDocumentID As String, strDocumentOwner As String, strTableId As String, Optional ByRef strSavePath As String = Nothing, Optional ByVal oProgressCallback As clProgressCallback = Nothing) As Boolean
    Dim blIsCheckOnly = String.IsNullOrEmpty(strSavePath)

    Dim strCustomUser = strDocumentOwner
    ' A configured sync username different from the owner is sent as the custom user; otherwise
    ' the owner itself is sent.
    If IsNotEmpty(Settings.DBProps.SyncUsername.StringValue) AndAlso strDocumentOwner <> Settings.DBProps.SyncUsername.StringValue Then
      strCustomUser = Settings.DBProps.SyncUsername.StringValue
    End If
    ' An empty strSavePath switches to check-only mode: the server is asked only whether the
    ' document exists, and nothing is written to the archive.
    Dim strUrl = GetMWServerAddress() & "/eAgenturMW/document/" & strDocumentOwner & "/" & strTableId & "/" & strDocumentID & IIf(blIsCheckOnly, "/checkonly:true/restcompliant:false", Nothing)
    Dim strAuth As String = "Logintype:Poweruser Custom User:" & strCustomUser & " Owner:" & Settings.DBProps.UID.Value & " Password:" & UrlEncode(Settings.DBProps.PWD.Value)

    Try
      Dim oCurrentRequest As HttpWebRequest = CreateHttpWebRequest(strUrl)
      oCurrentRequest.Headers.Add("Authorization", strAuth)
      Dim oResponse = oCurrentRequest.GetResponse()
      ' A text/javascript answer is an error message in JSON, so it is read as text like a check
      ' answer and never written into the archive file.
      If CType(oResponse, HttpWebResponse).ContentType.StartsWith("text/javascript") Then
        ' error messge returned as json
        blIsCheckOnly = True
        ' fehler geforced
      End If

      Using oResponseStream As IO.Stream = oResponse.GetResponseStream()
        If blIsCheckOnly Then
          Dim oReader = New IO.StreamReader(oResponseStream)
          Dim strData = oReader.ReadToEnd()
          oReader.Close()

          ' The match needs the exact text "ok": true with one space; any other answer returns
          ' False after logging it.
          If Not strData.ContainsCI("""ok"": true") Then
            LogError("mdEService.DownloadWebDocument", strData, strDocumentOwner & "/" & strTableId & "/" & strDocumentID)
            Return False
          End If
          If strData.Length < 20000 Then
            LogInfo("mdEService.DownloadWebDocument", strData, strDocumentOwner & "/" & strTableId & "/" & strDocumentID)
          End If
          Return True
        End If

        Dim oProgress = If(oProgressCallback, New clProgressCallback(100))
        ' A VB array bound is the upper index, so this buffer holds 65,537 bytes.
        Dim sBuffer(65536) As Byte
        Dim lTotalBytesRead As Long = 0
        Dim nBytesCount As Integer ' number of bytes read from the stream
        Try
          ' A progress dialog is opened here, and closed in Finally, only when the caller passed
          ' none; a caller's own callback is left to the caller.
          If Not oProgress Is oProgressCallback Then
            oProgress.ShowDialog()
            oProgress.Start()
          End If

          ' write codeblock to stream
          oProgress.Message = _T("Das Dokument wird vom Webserver heruntergeladen.")
          Using destinationFileStream As IO.Stream = clArchiveStorage.OpenArchiveFileStreamForWriting(strSavePath, True)
            Do
              nBytesCount = oResponseStream.Read(sBuffer, 0, sBuffer.Length)

              If nBytesCount <= 0 Then Exit Do
              destinationFileStream.Write(sBuffer, 0, nBytesCount)

              lTotalBytesRead += nBytesCount

              If oResponse.ContentLength > 100 Then
                ' Percent is bytes read divided by one hundredth of the length. For example,
                ' ContentLength 1,000,000 gives a divisor of 10,000, so 250,000 bytes read shows
                ' 25. The check above skips an unknown length (-1) or a tiny one, which would
                ' divide by zero.
                oProgress.SetProgress(CInt(lTotalBytesRead \ (oResponse.ContentLength \ 100)), _T("Download läuft"))
              End If

              If oProgress.UserTerminated Then
                Return False
              End If
            Loop

            ' Commit hands back the generated archive filename, and it reaches the caller through
            ' the ByRef strSavePath. A cancelled download returns before this line, so strSavePath
            ' is not updated.
            strSavePath = clArchiveStorage.Commit(destinationFileStream, strSavePath, True)
          End Using

          oProgress.SetProgress(100, _T("Download abgeschlossen"))


        Finally
          If Not oProgress Is oProgressCallback Then
            oProgress.Done()
          End If
        End Try
      End Using

      Return True

    Catch ex As Exception
      LogException($"mdEService.DownloadWebDocument {strDocumentOwner}/{strTableId}/{strDocumentID} to strSavePath={strSavePath} failed", ex)
    End Try

    Return False
  End Function

  ''' <summary>
  ''' friendly method to replicate the product from client to server
  ''' </summary>
  ''' <param name="oDataBlock"></param>
  ''' <param name="strOwner">product number to replicate</param>
  ''' <remarks>will throw an exception if the product could not exported</remarks>
  Public Sub CreateProductOnWebserver(oDataBlock As clDataBlock, strOwner As String)
    Dim oRIPR As New clRowIdentifier(strOwner, strOwner, xtbl.PR.Table)
    Dim oRecord As clRowData = oDataBlock.QueryRow(oRIPR)
    ' A record that fails to load stops everything before anything is sent to the server.
    If oRecord.Status <> clRowData.enRowStatus.enReady Then
      Throw New clLocalizedException("Der Datensatz zum Produkt {0} konnte nicht geladen werden", strOwner)
    End If
    ' this also covers the product replication dates, webcounters, and initial archive keys
    Dim dReplicationTime As DateTime? = CreateProductOnWebserver(strOwner)
    mdTracer.TraceInfo("fieldmap fuer das Produkt " & strOwner & "hochladen")
    Try
      ' create the fieldmap
      Dim oTaskList As New clSyncSystem.clSyncTaskList(New clSyncSystem.SyncTask(New clSyncSystem.SyncTaskSimple("21", New clSyncSystem.clSyncOwner(strOwner, mdFieldmap.enOwnerType.enOwnerProdukt)), clSyncSystem.enSyncType.UploadFieldmap))
      Dim oSync = New clSyncSystem(oDataBlock, oTaskList, False)
      Dim oStats As New clSyncSystem.clImportStats()
      Dim colErrorList As List(Of String) = oSync.SynchronizeFieldmap(oTaskList(0))
      If colErrorList.Count > 0 Then
        Throw New mimevel.common.Exceptions.MimevelException(String.Join(vbCrLf, colErrorList))
      End If
    Catch ex As Exception
      ' Fieldmap upload errors are shown rather than rethrown, so the replication date is still
      ' stored.
      ShowError(ex, _TF("Die Fieldmap für das Produkt {0} konnte nicht hochgeladen werden", strOwner), True)
    End Try
    '
    ' if no replication time came back, download the PRD record from the server
    ' and read the replication date from it
    '
    If dReplicationTime Is Nothing OrElse dReplicationTime = DateTime.MinValue Then
      dReplicationTime = Nothing
      Dim index As Integer = 0
      ' Rows changed in the last 30 minutes are fetched. The namespaces match the ADO rowset XML
      ' format, and the first row's _21901 attribute is taken.
      Dim prdrow = DownloadTable(oDataBlock, "21", strOwner, DateTime.Now.Subtract(New TimeSpan(0, 30, 0)), Nothing, index)
      Dim manager As New XmlNamespaceManager(prdrow.NameTable)
      manager.AddNamespace("rs", "urn:schemas-microsoft-com:rowset")
      manager.AddNamespace("z", "#RowsetSchema")
      Dim topnode As System.Xml.XmlNode = prdrow.SelectSingleNode("/xml/rs:data/z:row", manager)
      If Not topnode Is Nothing Then
        dReplicationTime = MakeDate(topnode.Attributes("_21901").Value)
      Else
        LogError("mdEService.CreateProductOnWebserver", "", prdrow.InnerXml)
        Throw New mimevel.common.Exceptions.MimevelException("Der PR-Datensatz konnte nicht zum ermitteln des Replication-Dates heruntergeladen werden")
      End If
    End If
    ' and finally store the replicated time into the local record
    If dReplicationTime.HasValue Then
      oRecord.ReplicationDate = dReplicationTime.Value
      oRecord.Changed = True
      oRecord.Save(oDataBlock)
    End If
  End Sub

End Module
