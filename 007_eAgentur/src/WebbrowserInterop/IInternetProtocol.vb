' Managed views of the urlmon COM interfaces, structures and enums that a pluggable protocol
' handler works with. A class factory is registered for a protocol name with
' IInternetSession.RegisterNameSpace, and urlmon creates the handler through
' IClassFactory.CreateInstance. urlmon then drives the handler through Start, Continue, Read and
' Terminate, and the handler reports progress, data and the result through IInternetProtocolSink.
' IInternetProtocolInfo lets the handler answer URL parsing, combining and comparing for its
' protocol.
Imports System.Runtime.InteropServices

Namespace WebbrowserInterop

    ''' <summary>
    ''' URL-Moniker (urlmon) COM-Schnittstellen für den Protokoll-Handler MHTFileProvider
    ''' </summary>
    <ComImport(), Guid("79eac9e3-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInternetProtocolRoot
        ''' <summary>
        ''' COM calls these methods by their slot in the vtable, not by name, so they must keep
        ''' their order; adding or moving a member breaks the binding.
        ''' </summary>
        Sub Start(<MarshalAs(UnmanagedType.LPWStr)> ByVal szURL As String, ByVal Sink As IInternetProtocolSink, ByVal pOIBindInfo As IInternetBindInfo, ByVal grfPI As UInt32, ByVal dwReserved As UInt32)
        ''' <summary>
        ''' Continue and Resume are in brackets because they are Visual Basic keywords.
        ''' </summary>
        Sub [Continue](ByRef pProtocolData As PROTOCOLDATA)
        Sub Abort(ByVal hrReason As Integer, ByVal dwOptions As UInt32)
        Sub Terminate(ByVal dwOptions As UInt32)
        Sub Suspend()
        Sub [Resume]()
    End Interface

    <ComImport(), Guid("79eac9e4-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInternetProtocol
        Inherits IInternetProtocolRoot
        ''' <summary>
        ''' With PreserveSig the implementation returns the HRESULT itself, so it can return success
        ''' codes other than S_OK, such as the end of the data, instead of having every success
        ''' turned into S_OK.
        ''' </summary>
        <PreserveSig()>
        Function Read(ByVal pv As IntPtr, ByVal cb As UInt32, ByRef cbRead As UInt32) As UInt32
        ''' <summary>
        ''' dlibMove is a signed 64-bit offset, and the new position comes back through the ByRef
        ''' unsigned 64-bit value.
        ''' </summary>
        Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As UInt32, ByRef ibNewPosition As UInt64)
        Sub LockRequest(ByVal dwOptions As UInt32)
        Sub UnlockRequest()
    End Interface

    <ComImport(), Guid("79eac9ec-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInternetProtocolInfo
        ''' <summary>
        ''' The result buffer is a raw pointer that holds room for cchResult characters; the
        ''' implementation writes into it, sets pcchResult and returns the HRESULT directly.
        ''' </summary>
        <PreserveSig()>
        Function ParseUrl(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl As String, ByVal ParseAction As PARSEACTION, ByVal dwParseFlags As UInt32, ByVal pwzBuffer As IntPtr, ByVal cchResult As UInt32, ByRef pcchResult As UInt32, ByVal dwReserved As UInt32) As UInt32
        <PreserveSig()>
        Function CombineUrl(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwzBaseUrl As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzRelativeUrl As String, ByVal dwCombineFlags As UInt32, ByVal pwzResult As IntPtr, ByVal cchResult As UInt32, ByRef pcchResult As UInt32, ByVal dwReserved As UInt32) As UInt32
        <PreserveSig()>
        Function CompareUrl(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl1 As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzUrl2 As String, ByVal dwCompareFlags As UInt32) As UInt32
    End Interface

    <ComImport(), Guid("79eac9e5-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInternetProtocolSink
        ''' <summary>
        ''' Hands a PROTOCOLDATA back to urlmon, which passes it to the handler's Continue.
        ''' </summary>
        Sub Switch(ByRef pProtocolData As PROTOCOLDATA)
        Sub ReportProgress(ByVal ulStatusCode As UInt32, <MarshalAs(UnmanagedType.LPWStr)> ByVal szStatusText As String)
        ''' <summary>
        ''' grfBSCF tells urlmon whether this is the first, a middle or the last data notice.
        ''' </summary>
        Sub ReportData(ByVal grfBSCF As BSCF, ByVal ulProgress As UInt32, ByVal ulProgressMax As UInt32)
        Sub ReportResult(ByVal hrResult As Integer, ByVal dwError As UInt32, <MarshalAs(UnmanagedType.LPWStr)> ByVal szResult As String)
    End Interface

    ''' <summary>
    ''' Has no members here, so it serves only as the type of Start's pOIBindInfo parameter.
    ''' </summary>
    <ComImport(), Guid("79eac9e1-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInternetBindInfo
    End Interface

    <ComImport(), Guid("79eac9e7-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IInternetSession
        ''' <summary>
        ''' rclsid is passed by reference, as COM expects for a class ID, and cPatterns must give
        ''' the number of strings in ppwzPatterns.
        ''' </summary>
        Sub RegisterNameSpace(ByVal pCF As IClassFactory, ByRef rclsid As Guid, <MarshalAs(UnmanagedType.LPWStr)> ByVal pwzProtocol As String, ByVal cPatterns As UInt32, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPWStr)> ByVal ppwzPatterns As String(), ByVal dwReserved As UInt32)
    End Interface

    <ComImport(), Guid("00000001-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface IClassFactory
        ''' <summary>
        ''' The new object goes back through ppvObject as a raw interface pointer, so the
        ''' implementation must create a COM pointer for the requested riid.
        ''' </summary>
        <PreserveSig()>
        Function CreateInstance(ByVal pUnkOuter As IntPtr, ByRef riid As Guid, ByRef ppvObject As IntPtr) As Integer
        Sub LockServer(ByVal fLock As Boolean)
    End Interface

    <ComImport(), Guid("6d5140c1-7436-11ce-8034-00aa006009fa"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Friend Interface UComIServiceProvider
        Sub QueryService(ByRef guidService As Guid, ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppvObject As Object)
    End Interface

    ''' <summary>
    ''' Sequential layout keeps the fields in the same order as the native structure, which urlmon
    ''' reads and writes directly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure PROTOCOLDATA
        Public grfFlags As UInt32
        Public dwState As UInt32
        Public pData As IntPtr
        Public cbData As UInt32
    End Structure

    ''' <summary>
    ''' Numbering starts at 1, and each member after that counts up by one.
    ''' </summary>
    Friend Enum PARSEACTION As UInt32
        PARSE_CANONICALIZE = 1
        PARSE_FRIENDLY
        PARSE_SECURITY_URL
        PARSE_ROOTDOCUMENT
        PARSE_DOCUMENT
        PARSE_ANCHOR
        PARSE_ENCODE_IS_UNESCAPE
        PARSE_DECODE_IS_ESCAPE
        PARSE_PATH_FROM_URL
        PARSE_URL_FROM_PATH
        PARSE_MIME
        PARSE_SERVER
        PARSE_SCHEMA
        PARSE_SITE
        PARSE_DOMAIN
        PARSE_LOCATION
        PARSE_SECURITY_DOMAIN
        PARSE_ESCAPE
        PARSE_UNESCAPE
    End Enum

    ''' <summary>
    ''' Each value is a single bit, so values combine with Or; for example, the first and the last
    ''' notice together give 1 + 4 = 5.
    ''' </summary>
    <Flags()>
    Friend Enum BSCF As UInt32
        BSCF_FIRSTDATANOTIFICATION = 1
        BSCF_INTERMEDIATEDATANOTIFICATION = 2
        BSCF_LASTDATANOTIFICATION = 4
        BSCF_DATAFULLYAVAILABLE = 8
        BSCF_AVAILABLEDATASIZEUNKNOWN = 16
    End Enum

End Namespace
