' Parses a request path into the pieces the server routes on. The constructor splits off and
' decodes query parameters, reads Table:, Key: and Owner: segments, maps the first segment to a
' session type and the second to a redirect, an HTML page, a JSON data session or a static file.
' GetData and SetData then dispatch on that result: data requests go to the session created here,
' pages and static files are read from disk in debug mode or from embedded resources otherwise,
' and HTML or mustache files get their partial tags expanded.
Imports eAgentur
Imports System.Text.RegularExpressions

Public Class clUrl

    ''' <summary>
    ''' Base folder for content files, used only in debug mode.
    ''' </summary>
    Const DocPath = "C:\src\apps\ixbeRen\dalmeRia.Server\Content\"
    Friend DataBlock As clDataBlock
    ''' <summary>
    ''' Non-empty path segments after slash normalization; Url(0) selects the area and Url(1) the
    ''' kind of request.
    ''' </summary>
    Public Url() As String
    Public FullUrl As String
    Public FullParams As String
    Public MimeType As String
    Public UrlType As enUrlType

    Public TableID As String
    Public Owner As String
    Public Key As String
    ''' <summary>
    ''' Session instance created by reflection for Data requests; it stays Nothing for pages and
    ''' static files.
    ''' </summary>
    Public Page As Object
    Public PageType As Type
    Public Redirect As String
    ''' <summary>
    ''' Decoded query parameters; a repeated name overwrites the earlier value, and a name without =
    ''' maps to an empty string.
    ''' </summary>
    Public Parameters As New Dictionary(Of String, String)

    ''' <summary>
    ''' Path segments such as Key:12 carry these prefixes, and the text after the prefix is the
    ''' value.
    ''' </summary>
    Public Const PrefixKey = "Key:"
    Public Const PrefixOwner = "Owner:"
    Public Const PrefixTable = "Table:"
    ''' <summary>
    ''' Registry section that remembers the most recently used key and owner per table.
    ''' </summary>
    Public Const MruKey = "MRU"

    Sub New(oDatablock As clDataBlock, strUrl As String)
        DataBlock = oDatablock
        ' Only the first ? separates path from parameters, e.g. /List/Data/Table:21?query=a gives
        ' \List\Data\Table:21 and query=a.
        Dim aryUrl = strUrl.Replace("/", "\").Split("?", 2)
        FullUrl = aryUrl(0)
        If aryUrl.Length > 1 Then
            FullParams = aryUrl.Last
            For Each strPair In FullParams.Split("&", StringSplitOptions.RemoveEmptyEntries)
                Dim aryPair = strPair.Split("=", 2)
                If aryPair.Length > 1 Then
                    ' Only values are URL-decoded, using ASCII; names are kept as sent.
                    Parameters(aryPair(0)) = mdEService.UrlDecode(aryPair(1), Text.Encoding.ASCII)
                Else
                    Parameters(aryPair(0)) = ""
                End If
            Next
        End If
        ' E.g. \List\Data\Table:21 becomes List, Data and Table:21.
        Url = FullUrl.Split("\", StringSplitOptions.RemoveEmptyEntries)


        'Identifier ermitteln:
        If Url.Count > 1 Then
            ' Prefixed segments may appear at any position; if a prefix occurs twice, the first
            ' match is used.
            TableID = Url.FirstOrDefault(Function(u) u.StartsWith(PrefixTable))
            If mdTools.IsNotEmpty(TableID) Then
                TableID = TableID.Substring(PrefixTable.Length)
            Else
                ' TableID is normalized to empty, whereas Key and Owner stay Nothing when absent.
                TableID = String.Empty
            End If
            Key = Url.FirstOrDefault(Function(u) u.StartsWith(PrefixKey))
            If mdTools.IsNotEmpty(Key) Then Key = Key.Substring(PrefixKey.Length)
            Owner = Url.FirstOrDefault(Function(u) u.StartsWith(PrefixOwner))
            If mdTools.IsNotEmpty(Owner) Then Owner = Owner.Substring(PrefixOwner.Length)

            ' A client sending Owner:undefined gets the table's default owner, but only for tables
            ' whose owner type is known.
            If Owner = "undefined" AndAlso mdTools.IsNotEmpty(TableID) AndAlso DataBlock.TableMap(TableID).OwnerType <> mdFieldmap.enOwnerType.enUnknown Then
                Owner = DataBlock.TableMap(TableID).DefaultOwner
            End If

            ' The area may force table and key and sets PageType; Data requests need PageType,
            ' which only Home, Reporting, Entity, Invoke, Lock and List set.
            Select Case Url(0)
                '----- Sonderbehandlung Tables über Factories ---------
                Case "Plan"         ' Planungen haben keine Owner-Infos, sie kommen aus den Arbeitskopien

                    TableID = "P0"
                Case "PlanSim"         ' Planungen haben keine Owner-Infos, sie kommen aus den Arbeitskopien
                    TableID = "P0"

                    '--- Webseiten " ---------
                Case "Home"
                    TableID = "98"
                    Key = "home"
                    PageType = GetType(clHomeSession)
                Case "Reporting"
                    TableID = "98"
                    Key = "reporting"
                    PageType = GetType(clReportingSession)
                Case "Risk"
                    TableID = "98"
                    Key = "risk"
                Case "Assets"
                    TableID = "98"
                    Key = "asset"
                Case "Config"
                    TableID = "98"
                    Key = "config"
                Case "Entity"
                    If String.IsNullOrEmpty(TableID) Then Throw New Exception("Entity-Schnittstelle benötigt unbedingt die Angabe Table:XX in der URL.")
                    PageType = GetType(clEntitySession)
                    Select Case TableID
                        Case "P1"
                            ' For table P1 a missing key is taken from the data engine's counter
                            ' for that table.
                            If String.IsNullOrEmpty(Key) Then Key = DataBlock.GetDataEngine.CounterValue(DataBlock, TableID)
                    End Select
                Case "Invoke"
                    PageType = GetType(clInvokeSession)
                Case "Lock"
                    If String.IsNullOrEmpty(TableID) Then Throw New Exception("Invoke-Schnittstelle benötigt unbedingt die Angabe Table:XX in der URL.")
                    PageType = GetType(clLockSession)
                Case "List"
                    If String.IsNullOrEmpty(TableID) Then Throw New Exception("List-Schnittstelle benötigt unbedingt die Angabe Table:XX in der URL.")
                    ' List requests without a key get the placeholder key list.
                    If String.IsNullOrEmpty(Key) Then Key = "list"
                    PageType = GetType(clListSession)
            End Select

            ' Each complete key/owner pair is stored per table so a later Key:MRU can restore it.
            If mdTools.IsNotEmpty(Key) AndAlso mdTools.IsNotEmpty(Owner) Then
                mdRegistry.SetSetting(PrefixKey & TableID, Key, MruKey)
                mdRegistry.SetSetting(PrefixOwner & TableID, Owner, MruKey)
            End If

            Select Case Url(1)
                Case "Page"
                    ' Page requests that name a table but no key, or ask for MRU, are redirected
                    ' to a URL with a concrete key and owner instead of being served.
                    If (mdTools.IsNotEmpty(TableID) AndAlso String.IsNullOrEmpty(Key)) OrElse Key = MruKey Then
                        If Key = MruKey Then
                            ' Stored values replace MRU; when nothing is stored, the empty
                            ' defaults leave GetIDentifier to fill key and owner.
                            Key = mdRegistry.GetSetting(PrefixKey & TableID, "", MruKey)
                            Owner = mdRegistry.GetSetting(PrefixOwner & TableID, "", MruKey)
                        End If
                        With GetIDentifier()
                            Key = .Key
                            Owner = .Owner
                        End With
                        Redirect = $"/{Url(0)}/{Url(1)}/{PrefixKey}{Key}/{PrefixOwner}{Owner}"
                    Else
                        'Als Seite zurückgeben
                        FullUrl = FullUrl.Split({"\Page\"}, StringSplitOptions.None)(0) & ".html"
                        ' FullUrl now names the page file, the path before \Page\ plus .html, e.g.
                        ' \Home\Page\Key:home becomes \Home.html.
                        MimeType = clMimeData.GetMimeType(FullUrl)
                        UrlType = enUrlType.enPage
                    End If
                Case "Data"
                    If mdTools.IsNotEmpty(TableID) AndAlso String.IsNullOrEmpty(Key) Then
                        With GetIDentifier()
                            Key = .Key
                            Owner = .Owner
                        End With
                    End If
                    MimeType = clMimeData.GetMimeType(".json")
                    UrlType = enUrlType.enData
                    ' Creates the session through a constructor taking (clDataBlock, clUrl), so
                    ' each PageType set above must offer that signature; the session's query or
                    ' action runs right here.
                    Page = CTypeDynamic(PageType.InvokeMember("New", Reflection.BindingFlags.CreateInstance, Nothing, Nothing, {DataBlock, Me}), PageType)
                Case Else

                    ' Any other second segment is treated as a static file at least two levels
                    ' deep.
                    MimeType = clMimeData.GetMimeType(FullUrl)
                    UrlType = enUrlType.enStatic
            End Select
        Else
            MimeType = clMimeData.GetMimeType(FullUrl)
            UrlType = enUrlType.enStatic
        End If
    End Sub

    ''' <summary>
    ''' Completes a row identifier: an empty key is drawn from the counter only for auto-counter
    ''' integer key fields, and an empty owner becomes the table default only when the owner type is
    ''' known. The results are written back into Key and Owner before the identifier is built.
    ''' </summary>
    Function GetIDentifier() As clRowIdentifier
        Dim Table = eAgentur.mdGlobals.TableMap(TableID)
        If String.IsNullOrEmpty(Key) AndAlso Table.KeyField.FieldType = mdFieldmap.enFieldType.enAutoCounterInt Then
            Key = DataBlock.GetDataEngine.CounterValue(DataBlock, Table.KeyField)
        End If
        If String.IsNullOrEmpty(Owner) AndAlso Table.OwnerType <> mdFieldmap.enOwnerType.enUnknown Then
            Owner = Table.DefaultOwner
        End If
        Return New clRowIdentifier(Key, Owner, TableID)
    End Function

    Sub SetData(oStream As IO.Stream)
        ' The whole body is read as text; an empty body leaves the session unchanged.
        Dim strData As String = New IO.StreamReader(oStream).ReadToEnd
        If mdTools.IsNotEmpty(strData) Then
            ' clInvokeSession is called directly; other sessions are reached late-bound, since
            ' clSession(Of T) has no non-generic base to cast to.
            If TypeOf Page Is clInvokeSession Then
                CType(Page, clInvokeSession).SetData(DataBlock, Key, Owner, strData)
            Else
                CallByName(Page, "SetData", CallType.Method, DataBlock, Key, Owner, strData)
            End If
        End If
    End Sub

    Function GetData(encoding As System.Text.Encoding) As Byte()
        Select Case UrlType
            Case enUrlType.enData
                Dim sData As String
                If TypeOf Page Is clInvokeSession Then
                    sData = CType(Page, clInvokeSession).GetData()
                Else
                    sData = CallByName(Page, "GetData", CallType.Method)
                End If
                Return mdTools.StripBOM(encoding.GetBytes(sData))
            Case enUrlType.enPage
                ' Only .html and .mustache files go through template expansion; other extensions
                ' are returned as raw bytes.
                Select Case FullUrl.Substring(FullUrl.LastIndexOf("."c))
                    Case ".html", ".mustache"
                        Return ParseMustacheTemplate(GetPageFromFile(FullUrl), encoding)
                    Case Else
                        Return GetPageFromFile(FullUrl)
                End Select
            Case enUrlType.enStatic
                Select Case FullUrl.Substring(FullUrl.LastIndexOf("."c))
                    Case ".html", ".mustache"
                        Return ParseMustacheTemplate(GetPageFromFile(FullUrl), encoding)
                    Case Else
                        Return GetPageFromFile(FullUrl)
                End Select
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Replaces each {{&gt; name}} tag, spaces allowed around the name, with its text, e.g. {{&gt;
    ''' header}} loads Templates\header.mustache. Replacement is single pass, so tags inside loaded
    ''' templates remain unexpanded.
    ''' </summary>
    Shared Function ParseMustacheTemplate(ByRef data As Byte(), encoding As System.Text.Encoding) As Byte()
        ' Static keeps one compiled regex for all calls.
        Static regex As New Regex("\{\{\>\s*(.+?)\s*\}\}", RegexOptions.Compiled)
        Return mdTools.StripBOM(encoding.GetBytes(regex.Replace(encoding.GetString(data), Function(m As Match) GetMustacheTemplateItem(encoding, m.Groups(1).Value))))
    End Function

    Shared Function GetMustacheTemplateItem(encoding As System.Text.Encoding, strTemplate As String) As String
        ' username and computername come from the current user; any other name is read as a
        ' template file.
        Select Case strTemplate
            Case "username"
                Return eAgentur.mdGlobals.User.FullName
            Case "computername"
                Return eAgentur.mdGlobals.User.UserDomain
            Case Else
                Return encoding.GetString(GetPageFromFile("Templates\" & strTemplate & ".mustache"))
        End Select
    End Function

    ''' <summary>
    ''' In debug mode files come from DocPath, and a path resolving outside it yields Nothing.
    ''' Otherwise only the file name is kept and matched against embedded resources prefixed with
    ''' dalmeRia.Server., so equal names in different folders map to the same resource.
    ''' </summary>
    Shared Function GetPageFromFile(strName As String) As Byte()
        If mdTools.DebugMode() Then
            Dim strBase As String = IO.Path.GetFullPath(DocPath)
            Dim strPath As String = IO.Path.GetFullPath(DocPath & "\" & strName)
            If Not strPath.StartsWith(strBase, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            If Not IO.File.Exists(strPath) Then MsgBox(strPath)
            Return mdTools.StripBOM(IO.File.ReadAllBytes(strPath))
        Else
            ' E.g. Templates\header.mustache becomes header.mustache.
            If strName.Contains("\") Then strName = strName.Substring(strName.LastIndexOf("\") + 1)
            Dim assembly = System.Reflection.Assembly.GetExecutingAssembly()
            For Each resourceName In assembly.GetManifestResourceNames
                If resourceName = "dalmeRia.Server." & strName Then
                    Dim stream = assembly.GetManifestResourceStream(resourceName)
                    Dim data As Byte() = New Byte(stream.Length - 1) {}
                    stream.Read(data, 0, stream.Length)
                    Return mdTools.StripBOM(data)
                End If
            Next
            ' No matching resource yields Nothing.
            Return Nothing
        End If
    End Function

    Enum enUrlType
        enPage = 0
        enData = 1
        enStatic = 2
    End Enum

End Class
