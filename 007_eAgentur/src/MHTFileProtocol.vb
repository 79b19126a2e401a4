' Serves in-process content under the custom "ixberen" URL scheme to the embedded web browser
' through URLMon pluggable-protocol interfaces. Touching MHTFileProvider (via
' clBrowserPluggableProtocol.Init) runs its shared constructor, which registers
' MHTProtocolClassFactory for the scheme. The factory then creates a fresh provider for each
' request. Start maps the URL to a stream: a tinymce file from an embedded zip, a built-in editor
' page, or a part of an MHT document registered through RegisterDocument. It reports all data as
' available so the browser pulls it with Read, while ParseUrl and CombineUrl keep ixberen pages in
' one security origin and resolve relative links back into the scheme.
Imports System.Runtime.InteropServices
Imports eAgentur.WebbrowserInterop

Friend Class clBrowserPluggableProtocol
    ''' <summary>
    ''' Calling MHTFileProvider.Init does nothing itself but forces its shared constructor, which
    ''' registers the scheme, so it must run before the browser navigates to any ixberen URL.
    ''' </summary>
    Public Shared Sub Init()
        '' Quick and dirty to trigger the initialization of the class
        MHTFileProvider.Init()

    End Sub
    ''' <summary>
    ''' Returns the URL under which the provider's document is served; pass the same provider object
    ''' to UnRegisterDocument, which matches by reference.
    ''' </summary>
    Public Shared Function RegisterDocument(documentProvider As IMHTDocumentProvider) As String
        Return MHTFileProvider.RegisterDocument(documentProvider)
    End Function

    Public Shared Sub UnRegisterDocument(documentProvider As IMHTDocumentProvider)
        MHTFileProvider.UnRegisterDocument(documentProvider)
    End Sub
End Class
Namespace WebbrowserInterop
Public Class eAgenturProtocoll
    ''' <summary>
    ''' Scheme root for all handled URLs; the document and resources prefixes below extend it, and
    ''' Start tells them apart by prefix.
    ''' </summary>
    Public Const cstrProtocolPrefix As String = "ixberen://inproc/"

    Public Const cstrDocumentProtocolPrefix As String = "ixberen://inproc/document/"
    Public Const cstrResourcesProtocolPrefix As String = "ixberen://inproc/resources/"

    Public Shared Function IsEagenturProtocol(url As String) As Boolean
        Return url.StartsWith(cstrProtocolPrefix, StringComparison.InvariantCultureIgnoreCase)
    End Function
End Class
Class TinyHtmlEditInfo
    ''' <summary>
    ''' Editor page served when a URL equals the document prefix exactly; its script tag points at
    ''' the resources prefix, so tinymce.js and the files it loads come back through Start's zip
    ''' branch.
    ''' </summary>
    Friend Const cstrTinyMCEEditor As String = "<!DOCTYPE html><html charset=""utf-8""><head><meta http-equiv=""X-UA-Compatible"" content=""IE=9"" /><META charset=utf-8 /> <META HTTP-EQUIV=""charset"" content=""utf-8"" /> <META HTTP-EQUIV=""Content-Type"" content""text/html; charset=utf-8"" />" & vbCrLf &
        "<script src='ixberen://inproc/resources/tinymce.zip/js/tinymce/tinymce.js'></script>" & vbCrLf &
        "<script>tinymce.init({selector:'textarea#htmlcontent',width:'100%',height:'75vh',menubar: false,toolbar_items_size: 'small',plugins: ['advlist autolink link image lists charmap  hr anchor searchreplace visualblocks code media table contextmenu textcolor paste textcolor colorpicker textpattern']});</script>" & vbCrLf &
        "</head><body><textarea id='htmlcontent' style='width:0px;height:0px;'>Leer</textarea></body></html>"

End Class

''' <summary>
''' Hands URLMon a new MHTFileProvider per CreateInstance call, so per-request fields such as the
''' current stream and byte count are not shared between requests.
''' </summary>
Friend Class MHTProtocolClassFactory
    Implements IClassFactory

    Friend Shared ReadOnly Instance As New MHTProtocolClassFactory()
    Friend data() As Byte
    Private ReadOnly IID_IInternetProtocolInfo As New Guid("{79eac9ec-baf9-11ce-8c82-00aa004ba90b}")
    Private Const E_NOINTERFACE As Integer = &H80004002

    Private Shared guidunknown As Guid = New Guid("00000000-0000-0000-C000-000000000046")

    ''' <summary>
    ''' Accepts the provider's class GUID or IUnknown (returning the IInternetProtocol view) and
    ''' IInternetProtocolInfo; any other interface id yields E_NOINTERFACE and leaves ppvObject
    ''' untouched. pUnkOuter is ignored.
    ''' </summary>
    Public Function CreateInstance(ByVal pUnkOuter As IntPtr, ByRef riid As Guid, ByRef ppvObject As IntPtr) As Integer Implements IClassFactory.CreateInstance


        If riid = GetType(MHTFileProvider).GUID OrElse riid = guidunknown Then
            ppvObject = Runtime.InteropServices.Marshal.GetComInterfaceForObject(New MHTFileProvider(Me), GetType(IInternetProtocol))
            Return 0 ' S_OK
        End If


        If riid = IID_IInternetProtocolInfo Then
            ppvObject = Runtime.InteropServices.Marshal.GetComInterfaceForObject(New MHTFileProvider(Me), GetType(IInternetProtocolInfo))
            Return 0 ' S_OK
        End If

        Return E_NOINTERFACE
    End Function

    Public Sub LockServer(ByVal fLock As Boolean) Implements IClassFactory.LockServer

    End Sub
End Class

''' <summary>
''' The GUID attribute is the CLSID passed to RegisterNameSpace and compared in CreateInstance, so
''' both places rely on it staying the same.
''' </summary>
<Runtime.InteropServices.Guid("171668AE-E848-4157-BF7F-3772DC89D400")>
Friend Class MHTFileProvider
    Implements IInternetProtocol, IInternetProtocolInfo


    Private Shared internetSession As IInternetSession = Nothing
    ''' <summary>
    ''' Maps document keys (full URLs ending in "DOC" plus a number) to providers; Start finds a
    ''' document here from the start of its URL.
    ''' </summary>
    Private Shared mhtDocumentProviders As New Dictionary(Of String, IMHTDocumentProvider)
    ''' <summary>
    ''' Incremented before use, so the first key ends in DOC1001.
    ''' </summary>
    Private Shared mnNextDocumentInstanceId As Integer = 1000

    ''' <summary>
    ''' Bytes of currentDocStream already handed to URLMon by Read; reset in Start and compared with
    ''' the stream length to detect the end of data.
    ''' </summary>
    Private written As Int64 = 0


    Private ProtSink As IInternetProtocolSink

    Private Const INET_E_USE_DEFAULT_PROTOCOLHANDLER As Integer = &H800C0011


    <Runtime.InteropServices.DllImport("urlmon.dll")>
    Private Shared Function CoInternetGetSession(dwSessionMode As UInt32, ByRef ppIInternetSession As IInternetSession, dwReserved As UInt32) As Integer
    End Function

    Friend Sub New()
    End Sub


    ''' <summary>
    ''' Runs once, when the type is first used: gets the process-wide URLMon session and registers
    ''' the shared factory as the handler for the "ixberen" namespace.
    ''' </summary>
    Shared Sub New()
        Dim cf = MHTProtocolClassFactory.Instance


        If internetSession Is Nothing Then

            CoInternetGetSession(0, internetSession, 0)
            internetSession.RegisterNameSpace(cf, GetType(MHTFileProvider).GUID, "ixberen", 0, Nothing, 0)

        End If

    End Sub

    Public Shared Sub Init()

    End Sub


    ''' <summary>
    ''' Interlocked.Increment keeps ids unique across threads; example: two registrations give
    ''' ".../document/DOC1001" and ".../document/DOC1002". Dictionary.Add throws if a key already
    ''' exists.
    ''' </summary>
    Friend Shared Function RegisterDocument(documentProvider As IMHTDocumentProvider) As String
        Dim nInstanceID As Integer = Threading.Interlocked.Increment(mnNextDocumentInstanceId)

        '' This is just a unique string we also can use in the URL
        Dim cstrDocumentKey As String = $"{eAgenturProtocoll.cstrDocumentProtocolPrefix}DOC{nInstanceID}"

        mhtDocumentProviders.Add(cstrDocumentKey, documentProvider)

        Return cstrDocumentKey
    End Function


    ''' <summary>
    ''' Compares by reference and stops after the first match; leaving the loop at once is required
    ''' because removing an entry invalidates the running key enumeration. A provider that was never
    ''' registered is ignored.
    ''' </summary>
    Friend Shared Sub UnRegisterDocument(documentProvider As IMHTDocumentProvider)
        For Each strKey As String In mhtDocumentProviders.Keys
            If (mhtDocumentProviders(strKey) Is documentProvider) Then
                mhtDocumentProviders.Remove(strKey)
                Exit For
            End If
        Next
    End Sub

    Private currentDoc As String = ""

    Private currentDocStream As System.IO.Stream

    Friend Sub New(creator As MHTProtocolClassFactory)
        written = 0
    End Sub

    <ComImport(), ComVisible(True), Guid("79eac9d2-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Interface IHttpNegotiate
        ' This event is called when a connection is about to be established with a resource.
        ' It allows the client to add additional headers as desired for the particular sources. 
        ' All the headers returned by this method will be added to the HTTP Get or Put request 
        ' to the resource by the pluggable protocol handler. 
        ' If there are multiples handlers in the same application domain registered for a given 
        ' scheme (protocol), there is no guarantee that the additional headers you add from 
        ' this handler will exactly get added to the headers for the requests that are sent by 
        ' this protocol handler for resources under the given scheme. Thus, you should not be 
        ' dependent on getting additional headers in this method for all HTTP requests.
        <PreserveSig()>
        Function BeginningTransaction(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal szURL As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal szHeaders As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)> ByVal dwReserved As UInt32, <Runtime.InteropServices.Out()> ByRef pszAdditionalHeaders As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.I4)> Integer
        ' This call notifies the client of the response from the Internet resource. This method 
        ' returns the set of additional headers the client wants the pluggable protocol to send 
        ' to the resource in case of redirection as szAdditionalRequestHeaders to this method. 
        ' If the next request needs additional header, the client shall return the information 
        ' in *pszAdditionalRequestHeaders and return S_OK, otherwise, it returns S_FALSE. The 
        ' buffer returned has to be allocated using CoTaskMemAlloc and will be freed by the 
        ' caller of this method.
        <PreserveSig()>
        Function OnResponse(<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.U4)> ByVal dwResponseCode As UInt32, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal szResponseHeaders As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal szRequestHeaders As String, <Runtime.InteropServices.Out()> ByRef pszAdditionalRequestHeaders As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.I4)> Integer
    End Interface

    ''' <summary>
    ''' Asks the sink, through its service provider interface, for the service and interface given
    ''' by id and returns what QueryService fills in.
    ''' </summary>
    Public Function IUnknown_QueryService(punk As Object, rsid As Guid, riid As Guid) As Object
        Dim psp As UComIServiceProvider = TryCast(punk, UComIServiceProvider)

        Dim ppvObject As Object = Nothing
        psp.QueryService(rsid, riid, ppvObject)
        Return ppvObject
    End Function

    ''' <summary>
    ''' VB Static locals in an instance method live per instance, so each provider extracts the
    ''' embedded tinymce.zip at most once; entries are looked up by backslash paths starting with
    ''' "tinymce\".
    ''' </summary>
    Function GettinymceZipContents() As Dictionary(Of String, Byte())
        Static s_blh As Dictionary(Of String, Byte()) = mdZipUnZip.GetZipContents(Me.GetType.Assembly.GetManifestResourceStream("eAgentur.tinymce.zip"), Nothing)

        Return s_blh

    End Function


    ''' <summary>
    ''' Chooses currentDocStream from the URL, reports its whole length as available in one
    ''' notification and finishes with ReportResult, after which URLMon calls Read until it gets
    ''' S_FALSE. A Nothing stream is reported as zero bytes, giving an empty response rather than an
    ''' error.
    ''' </summary>
    Sub Start(ByVal szURL As String, ByVal Sink As IInternetProtocolSink, ByVal pOIBindInfo As IInternetBindInfo, ByVal grfPI As UInt32, ByVal dwReserved As UInt32) Implements IInternetProtocol.Start
        ' The thrown ExternalException becomes the COM HRESULT INET_E_USE_DEFAULT_PROTOCOLHANDLER,
        ' telling URLMon to handle the URL elsewhere.
        If Not szURL.StartsWithCI(eAgenturProtocoll.cstrProtocolPrefix) Then
            Throw New Runtime.InteropServices.ExternalException(Nothing, INET_E_USE_DEFAULT_PROTOCOLHANDLER)
        End If

        If szURL.StartsWithCI(eAgenturProtocoll.cstrResourcesProtocolPrefix) Then
            Diagnostics.Trace.WriteLine("Start " & szURL)
            If szURL.StartsWithCI(eAgenturProtocoll.cstrResourcesProtocolPrefix & "tinymce.zip/") Then
                ' Skips the resources prefix plus the 12 characters of "tinymce.zip/"; example:
                ' ".../resources/tinymce.zip/js/tinymce/tinymce.js" becomes
                ' "tinymce\js\tinymce\tinymce.js", the zip key form.
                Dim cstrTinyPath = "tinymce\" & szURL.Substring(eAgenturProtocoll.cstrResourcesProtocolPrefix.Length + 12).Replace("/", "\")
                ' Fragment and query are cut off so "plugin.js?v=1" still finds "plugin.js".
                cstrTinyPath = cstrTinyPath.Split("#"c)(0)
                cstrTinyPath = cstrTinyPath.Split("?"c)(0)
                If GettinymceZipContents().ContainsKey(cstrTinyPath) Then
                    currentDocStream = New IO.MemoryStream(GettinymceZipContents()(cstrTinyPath), True)
                Else
                    currentDocStream = Nothing
                End If
            Else
                currentDocStream = Nothing
            End If
        ElseIf szURL.StartsWithCI(eAgenturProtocoll.cstrDocumentProtocolPrefix) Then
            Diagnostics.Trace.WriteLine("Start " & szURL)

            ' Keeps the prefix's trailing slash, so the bare document prefix leaves exactly "/"
            ' and selects the editor page.
            currentDoc = szURL.Substring(eAgenturProtocoll.cstrDocumentProtocolPrefix.Length - 1)

            If currentDoc = "/" Then
                currentDocStream = New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(TinyHtmlEditInfo.cstrTinyMCEEditor), True)
            Else
                currentDoc = currentDoc.TrimStart("/"c)
                If currentDoc.StartsWithCI("file:") Then
                    currentDoc = currentDoc.Substring(5)
                    Dim nColonPos As Integer = currentDoc.IndexOf(":/")
                    If nColonPos > -1 Then
                        currentDoc = currentDoc.Substring(nColonPos + 2)
                    End If
                    currentDoc = currentDoc.TrimStart("/"c)
                End If


                Dim doc As clMimeDocument = Nothing

                ' Takes the prefix, "DOC" and four more characters as the registry key, matching
                ' keys from RegisterDocument while ids have four digits (1001 to 9999); the key
                ' must still be registered or the indexer throws KeyNotFoundException. The rest of
                ' the URL after the key becomes the part name.
                If szURL.StartsWithCI(eAgenturProtocoll.cstrDocumentProtocolPrefix & "DOC") Then
                    Dim cstrDocumentInstance = szURL.Substring(0, eAgenturProtocoll.cstrDocumentProtocolPrefix.Length + 3 + 4)
                    doc = mhtDocumentProviders(cstrDocumentInstance).Document
                    currentDoc = szURL.Substring(cstrDocumentInstance.Length).TrimStart("/"c)
                End If

                ' Without a DOC key doc stays Nothing, so the stream is Nothing and an empty
                ' response follows.
                currentDocStream = doc?.GetPartStream(currentDoc)
                If currentDocStream IsNot Nothing Then
                    Dim negotiate As IHttpNegotiate = CType(IUnknown_QueryService(Sink, GetType(IHttpNegotiate).GUID, GetType(IHttpNegotiate).GUID), IHttpNegotiate)
                End If
            End If

        End If

        written = 0
        Me.ProtSink = Sink

        If currentDocStream Is Nothing Then
            ProtSink.ReportData(BSCF.BSCF_FIRSTDATANOTIFICATION Or BSCF.BSCF_LASTDATANOTIFICATION Or BSCF.BSCF_DATAFULLYAVAILABLE, 0, 0)
        Else
            ' Read copies from the current position and counts from zero, so the stream is rewound
            ' for each Start.
            currentDocStream.Position = 0
            ProtSink.ReportData(BSCF.BSCF_FIRSTDATANOTIFICATION Or BSCF.BSCF_LASTDATANOTIFICATION Or BSCF.BSCF_DATAFULLYAVAILABLE, CUInt(currentDocStream.Length), CUInt(currentDocStream.Length))
        End If

        ProtSink.ReportResult(S_OK, 0, Nothing)


    End Sub

    Friend Const S_OK As Integer = 0
    Const S_FALSE As Integer = 1

    ''' <summary>
    ''' Copies at most cb bytes per call and tracks progress in written; returns E_PENDING
    ''' (0x8000000A) while data remains and S_FALSE once everything is copied. Example: a 10000-byte
    ''' part read in 4096-byte calls yields 4096 and 4096 with E_PENDING, then 1808 with S_FALSE.
    ''' </summary>
    Function Read(ByVal pv As IntPtr, ByVal cb As UInt32, ByRef cbRead As UInt32) As UInt32 Implements IInternetProtocol.Read


        If currentDocStream Is Nothing Then
            cbRead = 0
            Return S_FALSE
        Else

            Dim bytesLeft As Integer = CInt(currentDocStream.Length - written)

            ' Clamps the request to the remaining bytes, so a request past the end copies only
            ' what is left.
            If cb > bytesLeft Then cb = CType(bytesLeft, UInt32)
            cbRead = cb

            ' Nothing left to copy reports end of data without touching the buffer.
            If cb = 0 Then
                Return S_FALSE
            End If

            Dim d(cb) As Byte

            currentDocStream.ReadExactly(d, 0, CInt(cb))

            System.Runtime.InteropServices.Marshal.Copy(d, 0, pv, CInt(cb))
            cbRead = cb
            written += cbRead

            If written >= currentDocStream.Length Then
                Return S_FALSE
            Else
                Return &H8000000AUI
            End If

        End If

    End Function

    Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As UInt32, _
     ByRef ibNewPosition As UInt64) Implements IInternetProtocol.Seek

        NotImpl()

    End Sub

    Sub Abort(ByVal hrReason As Integer, ByVal dwOptions As UInt32) _
     Implements IInternetProtocol.Abort

        NotImpl()

    End Sub

    Sub [Continue](ByRef pProtocolData As PROTOCOLDATA) _
     Implements IInternetProtocolRoot.Continue

        NotImpl()

    End Sub

    ''' <summary>
    ''' LockRequest, UnlockRequest and Terminate return success without work, since the stream
    ''' belongs to the provider object.
    ''' </summary>
    Sub LockRequest(ByVal dwOptions As UInt32) _
     Implements IInternetProtocol.LockRequest

        ' Pretend success

    End Sub

    Sub [Resume]() Implements IInternetProtocol.Resume

        NotImpl()

    End Sub

    Sub Suspend() Implements IInternetProtocol.Suspend

        NotImpl()

    End Sub

    Sub Terminate(ByVal dwOptions As UInt32) _
     Implements IInternetProtocolRoot.Terminate

        ' No resources need to be released, 
        '  so pretend success 

    End Sub

    Sub UnlockRequest() Implements IInternetProtocol.UnlockRequest

        ' Another fake success 

    End Sub

    ''' <summary>
    ''' Seek, Abort, Continue, Resume and Suspend all route here; the exception reaches COM as the
    ''' given HRESULT.
    ''' </summary>
    Public Shared Sub NotImpl()

        Throw New Runtime.InteropServices.ExternalException("Not implemented", Convert.ToInt32(&H8004000EUI))

    End Sub


    ''' <summary>
    ''' For ixberen URLs, the security URL, root document and security domain all map to the scheme
    ''' root, putting every ixberen page in one origin; the domain is the Uri host ("inproc") and
    ''' canonicalization returns the URL as given. Other actions or URLs get
    ''' INET_E_USE_DEFAULT_PROTOCOLHANDLER so URLMon falls back to its default parsing.
    ''' </summary>
    Function ParseUrl(ByVal pwzUrl As String, _
     ByVal ParseAction As PARSEACTION, _
     ByVal dwParseFlags As UInt32, _
     ByVal pwzBuffer As IntPtr, _
     ByVal cchResult As UInt32, _
     ByRef pcchResult As UInt32, _
     ByVal dwReserved As UInt32) As UInt32 _
     Implements IInternetProtocolInfo.ParseUrl

        If eAgenturProtocoll.IsEagenturProtocol(pwzUrl) Then
            Select Case ParseAction
                Case PARSEACTION.PARSE_SECURITY_URL
                    Return WriteLPWStr(eAgenturProtocoll.cstrProtocolPrefix, pwzBuffer, cchResult, pcchResult)
                Case PARSEACTION.PARSE_ROOTDOCUMENT
                    Return WriteLPWStr(eAgenturProtocoll.cstrProtocolPrefix, pwzBuffer, cchResult, pcchResult)
                Case PARSEACTION.PARSE_DOMAIN
                    Return WriteLPWStr(New System.Uri(eAgenturProtocoll.cstrProtocolPrefix).Host, pwzBuffer, cchResult, pcchResult)
                Case PARSEACTION.PARSE_CANONICALIZE
                    Return WriteLPWStr(pwzUrl, pwzBuffer, cchResult, pcchResult)
                Case PARSEACTION.PARSE_SECURITY_DOMAIN
                    Return WriteLPWStr(eAgenturProtocoll.cstrProtocolPrefix, pwzBuffer, cchResult, pcchResult)
            End Select
        End If

        pcchResult = 0
        Return &H800C0011UI


    End Function

    ''' <summary>
    ''' cchBufSize counts UTF-16 characters including the terminator; example: the 17-character
    ''' scheme root needs at least 18, and pcchResult is then 18. A smaller buffer returns S_FALSE
    ''' with nothing written and pcchResult unchanged.
    ''' </summary>
    Public Shared Function WriteLPWStr(ByVal value As String, _
     ByVal targetPtr As IntPtr, _
     ByVal cchBufSize As UInt32, _
     ByRef pcchResult As UInt32) As UInt32

        ' Add null terminator 
        If value.Length + 1 > cchBufSize Then

            Return S_FALSE

        Else

            ' Characters are copied first, then a 16-bit zero at byte offset Length*2 terminates
            ' the string.
            System.Runtime.InteropServices.Marshal.Copy(value.ToCharArray(), _
                0, targetPtr, value.Length)
            ' Special method that, on any platform,  
            '  writes a 16-bit value that represents  
            '  a Unicoode character 
            System.Runtime.InteropServices.Marshal.WriteInt16(targetPtr, _
                value.Length * 2, 0S)
            pcchResult = CType(value.Length + 1, UInt32)
            Return S_OK

        End If

    End Function

    Function CombineUrl(ByVal pwzBaseUrl As String, _
     ByVal pwzRelativeUrl As String, _
     ByVal dwCombineFlags As UInt32, _
     ByVal pwzResult As IntPtr, _
     ByVal cchResult As UInt32, _
     ByRef pcchResult As UInt32, _
     ByVal dwReserved As UInt32) As UInt32 _
     Implements IInternetProtocolInfo.CombineUrl

        Dim retUrl As String = Nothing


        ' These first two checks are case-sensitive, unlike the later ones.
        If (pwzRelativeUrl.StartsWith("noprefix:")) Then
            retUrl = pwzRelativeUrl.Substring(9)
        ElseIf (pwzRelativeUrl.StartsWith("cid:")) Then
            retUrl = pwzBaseUrl + "/" + pwzRelativeUrl
        ElseIf pwzRelativeUrl.StartsWith("http://", StringComparison.CurrentCultureIgnoreCase) OrElse pwzRelativeUrl.StartsWith("javascript:", StringComparison.CurrentCultureIgnoreCase) Then
            retUrl = pwzRelativeUrl
        ElseIf pwzRelativeUrl.StartsWith(eAgenturProtocoll.cstrProtocolPrefix, StringComparison.CurrentCultureIgnoreCase) Then
            retUrl = pwzRelativeUrl
        ElseIf pwzBaseUrl.StartsWith(eAgenturProtocoll.cstrResourcesProtocolPrefix, StringComparison.CurrentCultureIgnoreCase) Then
            retUrl = New System.Uri(New Uri(pwzBaseUrl), pwzRelativeUrl).ToString
        Else
            retUrl = $"{eAgenturProtocoll.cstrDocumentProtocolPrefix}{pwzRelativeUrl}"
        End If

        Return WriteLPWStr(retUrl, pwzResult, cchResult, pcchResult)

    End Function


    ''' <summary>
    ''' Uses culture-sensitive String.CompareTo; zero means the URLs are equal.
    ''' </summary>
    Function CompareUrl(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl2 As String, ByVal dwCompareFlags As UInt32) As UInt32 Implements IInternetProtocolInfo.CompareUrl
        Return CType(pwzUrl1.CompareTo(pwzUrl2), UInt32)

    End Function
End Class
End Namespace
