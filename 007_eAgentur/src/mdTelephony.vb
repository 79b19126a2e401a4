Imports System.Runtime.InteropServices
Imports mimevel.common

''' <summary>
''' Modul für TAPI Funktionen
''' </summary>
'''<remarks>Erweiterungen der Software</remarks>
Public Module mdTelephony
#Region "Consts"
  ''' <summary>
  ''' Nummer konnte nicht gewählt werden, Gerät nicht vorhanden
  ''' </summary>
  Private Const TAPIERR_NOREQUESTRECIPIENT As Integer = -2
  ''' <summary>
  ''' Nummer konnte nicht gewählt werden, TAPI-Queue voll
  ''' </summary>
  Private Const TAPIERR_REQUESTQUEUEFULL As Integer = -3
  ''' <summary>
  ''' Ungültige Anschlussnummer
  ''' </summary>
  Private Const TAPIERR_INVALDESTADDRESS As Integer = -4

  ''' <summary>
  ''' Handle to the line device (call) is invalid.
  ''' </summary>
  Const LINEERR_INVALLINEHANDLE As Integer = &H8000002B
  ''' <summary>
  ''' The specified media mode is not supported.
  ''' </summary>
  Const LINEERR_INVALMEDIAMODE As Integer = &H8000002F
  ''' <summary>
  ''' The specified device ID is too large, or the tapiRegistrationInstance parameter passed to the lineInitialize function is not valid.
  ''' </summary>
  Const LINEERR_NODEVICE As Integer = &H80000042

  ''' <summary>
  ''' One of the following conditions has occurred: The total character count of all strings and memory structures in the variable buffer is too big. 
  ''' This amount varies based on the platform. The service provider is unable to allocate enough memory to return the requested information.
  ''' </summary>
  Const LINEERR_NOMEM As Integer = &H80000048
#End Region

#Region "Win32 API Function Declarations"
  ''' <summary>
  ''' The <c>tapiRequestMakeCall</c> function enables client applications to request to be connected with a party at a particular telephone number.
  ''' </summary>
  ''' <param name="DestAddress">Points to a null-terminated string that contains the telephone number to be dialed. For more information about the format of the telephone number, see the <c>LINE_MAKECALL</c> notification.</param>
  ''' <param name="AppName">Points to a null-terminated string that identifies the application requesting the service. This name appears in the TAPI request recipient's notification dialog box so that the user knows which program sent the request.</param>
  ''' <param name="CalledParty">Points to a null-terminated string that contains the name of the party at the specified telephone number. This string identifies the telephone number for the service provider and TAPI request recipient's notification dialog box.</param>
  ''' <param name="Comment">Points to a null-terminated string that contains information about the call. This string also appears in the TAPI request recipient's notification dialog box.</param>
  ''' <returns>Returns zero if the function succeeds. Returns one of the following values if an error occurs:
  ''' <para>TAPIERR_NOREQUESTRECIPIENT The 2.0 and later version of Phone Dialer and the TAPI subsystem utility support this error value. No Windows Telephony dialing application is running, and none can be started.</para>
  ''' <para>TAPIERR_REQUESTQUEUEFULL The 2.0 and later version of Phone Dialer and the TAPI subsystem utility support this error value. The queue of pending Windows Telephony dialing requests is full.</para>
  ''' <para>TAPIERR_INVALDESTADDRESS The 3.0 and later version of Phone Dialer and the TAPI subsystem utility support this error value. The phone number is not valid.</para>
  ''' <para>TAPI will return a number of other errors, depending on the service provider.</para>
  ''' </returns>
  ''' <remarks>https://docs.microsoft.com/en-us/windows/win32/api/tapi/nf-tapi-taperequestmakecall</remarks>
  Private Declare Unicode Function tapiRequestMakeCall Lib "TAPI32.DLL" (
                                                                <MarshalAs(UnmanagedType.VBByRefStr)> ByRef DestAddress As String,
                                                                <MarshalAs(UnmanagedType.VBByRefStr)> ByRef AppName As String,
                                                                <MarshalAs(UnmanagedType.VBByRefStr)> ByRef CalledParty As String,
                                                                <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Comment As String) As Integer

  Private Declare Unicode Function lineConfigDialog Lib "TAPI32.DLL" (
                                                                     ByVal dwDeviceID As UInt32,
                                                                     ByVal hwndOwner As IntPtr,
                                                                     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDeviceClass As String) As Integer

  ''' <summary>
  ''' The lineGetDevConfig function retrieves a configuration information data structure (also known as a <i>DevCfg structure</i>) for the specified device.
  ''' This structure contains the current configuration of the device class so that applications can customize the device before it is opened. 
  ''' In the <i>lpszDeviceClass</i> parameter, you specify the device class (these values are the same as used for the lineConfigDialog function). 
  ''' The lineGetDevConfig function returns the DevCfg structure to the VARSTRING structure indicated by the <i>lpDeviceConfig</i> parameter. Before calling this function,
  ''' you must initialize the <c>dwTotalSize</c> member of the VARSTRING structure with the total number of bytes available to hold the data. 
  ''' Upon return from lineGetDevConfig, the <c>dwNeededSize</c> member indicates the total number of bytes needed to hold all the configuration information.
  ''' If <c>dwNeededSize</c> is greater than the original value of <c>dwTotalSize</c> upon completion, then the structure was not completely filled and should be re-allocated with the size specified in <c>dwNeededSize</c>. Then, lineGetDevConfig should be called again.
  ''' </summary>
  ''' <param name="dwDeviceID">Specifies the line device to be examined.</param>
  ''' <param name="lpVarString">Points to a VARSTRING structure. On input, the VARSTRING structure must be filled in with the correct <c>dwTotalSize</c> entry. This determines the size of the memory required for this function. On output, the VARSTRING structure is filled with the device configuration information (the <i>DevCfg structure</i>).</param>
  ''' <param name="lpszDeviceClass">Points to a null-terminated string that identifies the low-level device class of the device being examined. 
  '''                          This string can be any one of those returned in a previous call to <c>lineGetID</c>, which queries for a TAPI device's handle.
  '''                          The recognized standard device class values are as follows:
  ''' <list type="bullet">
  ''' <item>"wave/in"—Wave input</item>
  ''' <item>"wave/out"—Wave output</item>
  ''' <item>"tapi/line"—Telephony line device</item>
  ''' <item>"midi/in"—MIDI input</item>
  ''' <item>"midi/out"—MIDI output</item>
  ''' <item>"tapi/phone"—Telephony phone device</item>
  ''' </list>
  ''' </param>
  ''' <returns>
  ''' Returns zero if the function succeeds, or an error number if an error occurs. Possible values include the following:
  '''      <c>LINEERR_BADDEVICEID </c>,
  '''      <c>LINEERR_INVALPOINTER </c>, 
  '''      <c>LINEERR_NOMEM </c>,
  '''      <c>LINEERR_INVALDEVICECLASS </c>,
  '''      <c>LINEERR_NODEVICE </c>,
  '''      <c>LINEERR_STRUCTURETOOSMALL </c>
  ''' </returns>
  ''' <remarks>https://docs.microsoft.com/en-us/windows/win32/api/tapi/nf-tapi-linegetdevconfig</remarks>
  Private Declare Unicode Function lineGetDevConfig Lib "TAPI32.DLL" (
                                                                     ByVal dwDeviceID As UInt32,
                                                                     ByVal lpVarString As IntPtr,
                                                                     <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszDeviceClass As String) As Integer

  ''' <summary>
  ''' This buffer overload is used when variable-length data must be read after the fixed part. The
  ''' ByRef overload below fills only the fixed structure.
  ''' </summary>
  Private Declare Unicode Function lineGetDevCaps Lib "TAPI32.DLL" (
                                                                   ByVal hLineApp As IntPtr,
                                                                   ByVal dwDeviceID As UInt32,
                                                                   ByVal dwAPIVersion As UInt32,
                                                                   ByVal dwExtVersion As UInt32,
                                                                   ByVal lpLineDevCaps As IntPtr) As Integer

  Private Declare Unicode Function lineGetDevCaps Lib "TAPI32.DLL" (
                                                                   ByVal hLineApp As IntPtr,
                                                                   ByVal dwDeviceID As UInt32,
                                                                   ByVal dwAPIVersion As UInt32,
                                                                   ByVal dwExtVersion As UInt32,
                                                                   ByRef LineDevCaps As LINEDEVCAPS) As Integer

  ''' <summary>
  ''' The alias names the wide-character entry point explicitly.
  ''' </summary>
  Private Declare Unicode Function lineInitializeEx Lib "TAPI32.DLL" Alias "lineInitializeExW" (
                                                                   ByRef lphLineApp As IntPtr,
                                                                   ByVal hInstance As IntPtr,
                                                                   ByVal lpfnCallback As LineCallbackFuncDelegate,
                                                                   <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszFriendlyAppName As String,
                                                                   ByRef lpdwNumDevs As UInt32,
                                                                   ByRef lpdwAPIVersion As UInt32,
                                                                   ByRef lpLineInitializeExParams As LINEINITIALIZEEXPARAMS) As Integer

  Private Declare Unicode Function lineShutdown Lib "TAPI32.DLL" (ByVal hLineApp As IntPtr) As Integer

  Private Declare Unicode Function lineClose Lib "TAPI32.DLL" (ByVal hLine As UInt32) As Integer

  Private Declare Unicode Function lineNegotiateAPIVersion Lib "TAPI32.DLL" (
                                                                   ByVal hLineApp As IntPtr,
                                                                   ByVal dwDeviceID As UInt32,
                                                                   ByVal dwAPILowVersion As UInt32,
                                                                   ByVal dwAPIHighVersion As UInt32,
                                                                   ByRef lpdwAPIVersion As UInt32,
                                                                   ByRef lpExtensionID As LINEEXTENSIONID) As Integer

  Private Declare Unicode Function lineOpen Lib "TAPI32.DLL" (
                                                                   ByVal hLineApp As IntPtr,
                                                                   ByVal dwDeviceID As UInt32,
                                                                   ByRef hLine As UInt32,
                                                                   ByVal dwAPIVersion As UInt32,
                                                                   ByVal dwExtVersion As UInt32,
                                                                   ByVal dwCallbackInstance As IntPtr,
                                                                   ByVal dwPrivileges As Integer,
                                                                   ByVal dwMediaModes As Integer,
                                                                   ByVal lpCallParams As IntPtr) As Integer

  ''' <summary>
  ''' The alias names the wide-character entry point explicitly.
  ''' </summary>
  Private Declare Unicode Function lineMakeCall Lib "TAPI32.DLL" Alias "lineMakeCallW" (
                                                                   ByVal hLine As UInt32,
                                                                   ByRef lphCall As UInt32,
                                                                   <MarshalAs(UnmanagedType.VBByRefStr)> ByRef DestAddress As String,
                                                                   ByVal dwCountryCode As Integer,
                                                                   ByVal lpCallParams As IntPtr) As Integer

  Private Declare Unicode Function lineDeallocateCall Lib "TAPI32.DLL" (ByVal hCall As UInt32) As Integer
#End Region

#Region "telephony Line device"
  ''' The LINEDEVCAPS structure describes the capabilities of the line device. This includes the switch and provider information, capability sets, and strings corresponding to the index values contained in the location structure. This structure contains most of the information about the device. Additional dynamically-sized information is contained in the ProviderInfo string, the SwitchInfoString, and other dynamically-sized fields contained in the structure supplied by the service provider.
  ''' Before calling any function that returns this structure, an application must fill the dwTotalSize member of the structure with the number of bytes available for TAPI to return the information specified by the function.
  ''' When the function returns, and if no error is returned from the function call, the dwNeededSize will contain the number of bytes that the service provider needs to return all of the device capabilities.
  ''' If, upon completion, dwNeededSize is greater than the original value of dwTotalSize, then the extended structure was not completely filled. This is because an application passed in a smaller structure than was needed to accommodate the entire information block. In the dynamically-sized fields contained in the structure, it is worth noting that some service providers will return a successful result if there is not enough room in dwTotalSize to fill the dynamic fields correctly. To be sure that the application will work reliably with all the possible service providers, always allocate more space than is necessary for a given capability. Note also that some service providers will not enforce the dwStringFormat member values.
  ''' The initialization of this structure includes the initialization of telephone network capabilities. Specific telephone device information varies depending on the network to which the line device is connected. The kind and number of capabilities change with the bearer medium. Basic service has several capabilities; the capabilities are the same for all bearer types. These include the line name and line permanent identifier.
  ''' An application can query for the dwMediaModes of the device and compare them with those modes required by the application. The dwMediaModes that are returned by a service provider are the possible media modes that might be offered to an application at different times as a function of the state of the line device. However, TAPI can allow an application to make use of modes that are additive, if they meet the criteria, whether or not the modes are included in the modes reported by the device. If any of the modes returned meet the requirements of the application, the application can use the device.
  ''' Depending on the medium that is used, a service provider can support media mode choices during the initialization procedure. In this case, dwMediaModes is a power set of the modes associated with the current bearer service provided by the telephone network. This set can change after the connection is established, depending on the medium in use.
  ''' For a plain old telephone service (POTS) bearer service, the lineGetDevCaps function must return LINEMEDIAMODE_INTERACTIVEVOICE, LINEMEDIAMODE_DATAMODEM, and possibly LINEMEDIAMODE_AUTOMATEDVOICE. These three modes are likely to be available at different times on the same call. For example, you can use the modem (dataComm) capability after LINEMEDIAMODE_INTERACTIVEVOICE is initially used, and so on.
  <StructLayout(LayoutKind.Sequential)>
  Friend Structure LINEDEVCAPS
    ''' <summary>
    ''' Field order and widths must match the native LINEDEVCAPS exactly. The Offset fields count
    ''' bytes from the start of this structure, and TAPI places the variable-length data after the
    ''' fixed part.
    ''' </summary>
    Public dwTotalSize As UInt32 'total size in bytes of this entire data structure
    Public dwNeededSize As UInt32
    Public dwUsedSize As UInt32

    '       // information about service provider (SP)
    Public dwProviderInfoSize As UInt32
    Public dwProviderInfoOffset As UInt32

    '    // switch information
    Public dwSwitchInfoSize As UInt32
    Public dwSwitchInfoOffset As UInt32

    '    // permanent line ID
    Public dwPermanentLineID As UInt32

    Public dwLineNameSize As UInt32
    Public dwLineNameOffset As UInt32

    Public dwStringFormat As UInt32

    Public dwAddressModes As UInt32
    Public dwNumAddresses As UInt32
    Public dwBearerModes As UInt32

    Public dwMaxRate As UInt32
    Public dwMediaModes As UInt32

    Public dwGenerateToneModes As UInt32
    Public dwGenerateToneMaxNumFreq As UInt32

    Public dwGenerateDigitModes As UInt32
    Public dwMonitorToneMaxNumFreq As UInt32
    Public dwMonitorToneMaxNumEntries As UInt32
    Public dwMonitorDigitModes As UInt32
    Public dwGatherDigitsMinTimeout As UInt32

    Public dwGatherDigitsMaxTimeout As UInt32

    Public dwMedCtlDigitMaxListSize As UInt32
    Public dwMedCtlMediaMaxListSize As UInt32
    Public dwMedCtlToneMaxListSize As UInt32

    Public dwMedCtlCallStateMaxListSize As UInt32

    Public dwDevCapFlags As UInt32
    Public dwMaxNumActiveCalls As UInt32
    Public dwAnswerMode As UInt32

    Public dwRingModes As UInt32
    Public dwLineStates As UInt32
    Public dwUUIAcceptSize As UInt32

    Public dwUUIAnswerSize As UInt32
    Public dwUUIMakeCallSize As UInt32
    Public dwUUIDropSize As UInt32

    Public dwUUISendUserUserInfoSize As UInt32
    Public dwUUICallInfoSize As UInt32


    ''' <summary>
    ''' These are embedded by value, 16 bytes each, not as pointers.
    ''' </summary>
    Public MinDialParams As LINEDIALPARAMS
    Public MaxDialParams As LINEDIALPARAMS
    Public DefaultDialParams As LINEDIALPARAMS

    Public dwNumTerminals As UInt32
    Public dwTerminalCapsSize As UInt32
    Public dwTerminalCapsOffset As UInt32

    Public dwTerminalTextEntrySize As UInt32
    Public dwTerminalTextSize As UInt32

    Public dwTerminalTextOffset As UInt32
    Public dwDevSpecificSize As UInt32

    Public dwDevSpecificOffset As UInt32

    Public dwLineFeatures As UInt32
    Public dwSettableDevStatus As UInt32


    '   // These members are available under windows2000 and later
    '                //versions of TAPI only
    Public dwDeviceClassesSize As UInt32

    Public dwDeviceClassesOffset As UInt32
    ''' <summary>
    ''' Guid is 16 bytes and keeps the native layout.
    ''' </summary>
    Public PermanentLineGuid As Guid

    Public dwAddressTypes As UInt32

    Public ProtocolGuid As Guid

    Public dwAvailableTracking As UInt32
  End Structure


#Region "consts"
  ''' <summary>
  ''' =1 No privilege has been granted to the call object. The application can read information but no call control operations are applicable.
  ''' </summary>
  Const LINECALLPRIVILEGE_NONE As Integer = 1
  ''' <summary>
  ''' =2 The application has been granted monitor privilege to the call object. The application has the ability to read information but not to control the call.
  ''' </summary>
  Const LINECALLPRIVILEGE_MONITOR As Integer = 2
  ''' <summary>
  ''' =4 The application has been granted owner privilege to the call object and has the ability to both modify the state of a call and monitor the call.
  ''' </summary>
  Const LINECALLPRIVILEGE_OWNER As Integer = 4

  ''' <summary>
  ''' =2 Media mode cannot be determined.
  ''' </summary>
  Const LINEMEDIAMODE_UNKNOWN As Integer = 2
  ''' <summary>
  ''' =4 Exchange of information primarily using a human voice. Note that this mode is not usually detected by TAPI line devices because it is primarily a human decision.
  ''' </summary>
  Const LINEMEDIAMODE_INTERACTIVEVOICE As Integer = 4
  ''' <summary>
  ''' =16 Exchange of data between computers using audio tones.
  ''' </summary>
  Const LINEMEDIAMODE_DATAMODEM As Integer = 16

  ''' <summary>
  ''' Specify that instead of a callback function or an event handle or completion port, a hidden window will be used for event notification.
  ''' </summary>
  Const LINEINITIALIZEEXOPTION_USEHIDDENWINDOW As Integer = &H1



  Const LINE_CALLINFO As Integer = 1
  Const LINE_CALLSTATE As Integer = 2
  Const LINE_CLOSE As Integer = 3
  Const LINE_DEVSPECIFICFEATURE As Integer = 5
  Const LINE_REPLY As Integer = &HC

  ''' <summary>
  ''' The high word is the major version and the low word the minor, so &amp;H20002 is TAPI 2.2.
  ''' </summary>
  Const TAPI_CURRENT_VERSION As UInt32 = &H20002
#End Region

#Region "Structs"
  ''' <summary>
  ''' Layout must match the native structure. hEventOrCompletionPort is pointer-sized, so
  ''' Marshal.SizeOf gives a different dwTotalSize in 32-bit and 64-bit processes.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential)>
  Private Structure LINEINITIALIZEEXPARAMS
    ''' <summary>
    ''' Total amount of memory that the client has allocated for this structure. It is used by TAPI to check whether the client has the correct version of this structure.
    ''' </summary>
    Public dwTotalSize As UInt32

    ''' <summary>
    ''' Amount of memory that TAPI needs to store the LINEINITIALIZEEXPARAMS structure. The value is always less than or equal to the value in the dwTotalSize field. If the value is larger than dwTotalSize, then a version mismatch occurred and this structure has been partially ignored. An application should check the dwNeededSize field to determine whether the structure returned is the correct size.
    ''' </summary>
    Public dwNeededSize As UInt32

    '''<summary>
    ''' Size of the valid information in the structure. If LINEINITIALIZEEXOPTION_USEEVENT, LINEINITIALIZEEXOPTION_USEHIDDENWINDOW, or LINEINITIALIZEEXOPTION_USECOMPLETIONPORT is set in the dwOptions field, this size should be 16. If LINEINITIALIZEEXOPTION_USEHIDDENWINDOW is set, all members after dwTotalSize depend on the value in the dwUsedSize field, not dwTotalSize.
    ''' </summary>
    Public dwUsedSize As UInt32

    ''' <summary>
    ''' Contains one of the following three values: LINEINITIALIZEEXOPTION_USEEVENT, LINEINITIALIZEEXOPTION_USEHIDDENWINDOW, or LINEINITIALIZEEXOPTION_USECOMPLETIONPORT.
    ''' If LINEINITIALIZEEXOPTION_USEEVENT is specified, then hEvent contains the handle to the notification event.
    ''' If LINEINITIALIZEEXOPTION_USEHIDDENWINDOW is specified, this member is ignored upon input, as notification is done via a window message.
    ''' </summary>
    Public dwOptions As UInt32

    Public hEventOrCompletionPort As IntPtr
    Public dwCompletionKey As UInt32
  End Structure


  <StructLayout(LayoutKind.Sequential)>
  Friend Structure LINEEXTENSIONID
    Public dwExtensionID0 As UInt32
    Public dwExtensionID1 As UInt32
    Public dwExtensionID2 As UInt32
    Public dwExtensionID3 As UInt32
  End Structure

  <StructLayout(LayoutKind.Sequential)>
  Friend Structure LINEDIALPARAMS
    Public dwDialPause As UInt32  'time, in milliseconds, to pause during dialing when a comma (,) is encountered in the dial string; valid only for lineDial, lineMakeCall, and lineSetupConference. Default value is 800.
    Public dwDialSpeed As UInt32  'rate, in words per minute, of dialing; valid only for lineDial, lineMakeCall, and lineSetupConference. Default value is 10.
    Public dwDigitDuration As UInt32  'time, in milliseconds, to dial a digit; valid only for lineDial, lineMakeCall, and lineSetupConference. Default value is 10.
    Public dwWaitForDialtone As UInt32  'time, in milliseconds, to wait for a dial tone as noted in the dial string with a W character; valid only for lineDial, lineMakeCall, and lineSetupConference. Default value is 2000.
  End Structure


  ''' <summary>
  ''' Snapshot of one device's capabilities. lineDevCaps holds only the fixed part, because the
  ''' buffer holding the variable-length data is freed before GetDevCaps returns.
  ''' </summary>
  Public Structure LineInfo
    Public Name As String
    Public PermanentLineID As UInteger
    Public MediaModesAvailable As UInteger
    Friend lineDevCaps As LINEDEVCAPS
  End Structure

#End Region

#Region "Line Events/ Callbacks"


  ''' <summary>
  ''' Parameter widths follow TAPI's LINECALLBACK: the device and message are 32-bit, while the
  ''' instance and parameters are pointer-sized.
  ''' </summary>
  Private Delegate Sub LineCallbackFuncDelegate(ByVal dwDevice As UInteger, ByVal dwMsg As UInteger, ByVal dwCallbackInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr, ByVal dwParam3 As IntPtr)

  ''' <summary>
  ''' If hidden window notification is used, this will receive events for all lines, not just one line.
  ''' </summary>
  Private Sub LineCallbackFunc(ByVal dwDevice As UInteger, ByVal dwMsg As UInteger, ByVal dwCallbackInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr, ByVal dwParam3 As IntPtr)
    If dwMsg = LINE_REPLY Then
      Dim requestID As UInt32
      requestID = dwParam1.ToInt32()
      Dim lReturn As UInt32
      lReturn = dwParam2.ToInt32()
    End If
  End Sub


#End Region

  ''' <summary>
  ''' Get a list of all Win32 lines
  ''' </summary>
  Public Function GetLines() As List(Of LineInfo)
    Return GetLines(dummyLogger)
  End Function


  ''' <summary>
  ''' A Nothing log falls back to dummyLogger. Each call initializes and shuts down its own TAPI
  ''' instance.
  ''' </summary>
  Public Function GetLines(ByVal log As ILog) As List(Of LineInfo)
    If log Is Nothing Then
      log = dummyLogger
    End If

    Dim lines As New List(Of LineInfo)

    Dim hLineApp As New IntPtr
    Dim dwNumDevs As UInteger = 0
    Dim lReturn As Integer


    ' This is in/out: it passes the highest version this module supports and receives the version
    ' TAPI uses.
    Dim dwTAPIVersion As UInt32 = TAPI_CURRENT_VERSION
    Dim LineInitializeParams As New LINEINITIALIZEEXPARAMS
    ' TAPI uses dwTotalSize to tell which version of this structure it was given. With the
    ' hidden-window option, events arrive as window messages, so callbacks run only while the
    ' initializing thread processes messages.
    LineInitializeParams.dwTotalSize = CUInt(Marshal.SizeOf(LineInitializeParams))
    LineInitializeParams.dwOptions = LINEINITIALIZEEXOPTION_USEHIDDENWINDOW

    log.WriteLine("init lines")
    lReturn = lineInitializeEx(hLineApp, IntPtr.Zero, AddressOf LineCallbackFunc, "eAgentur.Net", dwNumDevs, dwTAPIVersion, LineInitializeParams)
    CheckResult("lineInitializeEx", lReturn)
    log.WriteLine(String.Format("dwNumDevs={0} = 0x{1:x}", dwNumDevs, dwTAPIVersion))

    ' Required guard: with dwNumDevs = 0, dwNumDevs - 1 on an unsigned value would overflow.
    If dwNumDevs > 0 Then
      For iDev As UInteger = 0 To dwNumDevs - 1
        Try
          Dim dwApiVersion As UInt32 = 0
          Dim ExtensionID As New LINEEXTENSIONID


          ' Any version from 1.3 (&H10003) to 2.2 is accepted. dwApiVersion receives the
          ' negotiated version, which GetDevCaps must use for this device.
          lReturn = lineNegotiateAPIVersion(hLineApp, iDev, &H10003, TAPI_CURRENT_VERSION, dwApiVersion, ExtensionID)
          ' A device that fails negotiation is logged and skipped, so the remaining devices are
          ' still listed.
          If lReturn = LINEERR_NODEVICE Then
            log.WriteLine("#" & iDev.ToString & ":No device->skipping")
            Continue For
          Else
            Try
              CheckResult("lineNegotiateAPIVersion", lReturn)
            Catch ex As Exception
              log.WriteLine("#" & iDev.ToString & ":" & ex.Message & "->skipping")
              Continue For
            End Try
          End If


          log.WriteLine(String.Format("{2}: dwApiVersion=0x{0:x} ExtensionID.dwExtensionID0={1}, lReturn={3:X}", dwApiVersion, ExtensionID.dwExtensionID0, iDev, lReturn))

          Dim objLineDevInfo = GetDevCaps(hLineApp, iDev, dwApiVersion, log)
          lines.Add(objLineDevInfo)
        Catch ex As Exception
          log.WriteLine(ex.Message)
        End Try
      Next
    End If
    ' This ends the TAPI session, and hLineApp is not valid afterwards.
    lineShutdown(hLineApp)

    Return lines
  End Function


  Private Function GetDevCaps(ByVal hLineApp As IntPtr, ByVal dwDeviceID As UInt32, ByVal dwApiVersion As UInt32, ByVal log As ILog) As LineInfo
    Dim Line As New LineInfo
    ' A single fixed buffer, much larger than the fixed part of LINEDEVCAPS, so the
    ' variable-length strings fit in one call.
    Dim dwSize As UInt32 = 100000
    Dim pData As IntPtr = Marshal.AllocCoTaskMem(dwSize)
    Dim DevCaps As LINEDEVCAPS

    DevCaps = New LINEDEVCAPS
    DevCaps.dwTotalSize = dwSize

    ' TAPI reads dwTotalSize from the buffer to learn how much space it may fill, so it must be
    ' written before the call.
    Marshal.StructureToPtr(DevCaps, pData, False)

    'Then do actual API calls:
    Dim lReturn = lineGetDevCaps(hLineApp, dwDeviceID, dwApiVersion, Nothing, pData)
    log.WriteLine(String.Format("   lineGetDevCaps lReturn={0}, lasterr={1}", lReturn, Marshal.GetLastWin32Error))


    ' This reads the fixed part back. The variable data stays in pData and is read by offset
    ' below.
    DevCaps = DirectCast(Marshal.PtrToStructure(pData, GetType(LINEDEVCAPS)), LINEDEVCAPS)

    ' A zero size yields a placeholder, so Name is never Nothing.
    If DevCaps.dwLineNameSize > 0 Then
      Dim b(DevCaps.dwLineNameSize - 1) As Byte
      ' The offset counts from the buffer start. For example, an offset of 400 with a size of 20
      ' copies bytes 400 to 419.
      Marshal.Copy(New IntPtr(pData.ToInt64() + DevCaps.dwLineNameOffset), b, 0, b.Length)
      ' The last byte is dropped as the terminator, so a size of 20 decodes 19 bytes.
      Line.Name = System.Text.Encoding.ASCII.GetString(b, 0, b.Length - 1)
    Else
      Line.Name = "<empty name>"
    End If

    ' Free the buffer only after all reads from pData. DevCaps is a managed copy and stays usable
    ' afterwards.
    Marshal.FreeCoTaskMem(pData) 'Free

    Line.PermanentLineID = DevCaps.dwPermanentLineID
    Line.MediaModesAvailable = DevCaps.dwMediaModes
    Line.lineDevCaps = DevCaps
    Return Line
  End Function


#End Region

#Region "Redial-Line"
  ''' <summary>
  ''' Retrieve PermanentLineNumber of preffered line to redial or dial
  ''' </summary>
  ''' <remarks>You can use the "GetLines" and the returned LineInfo.PermanentLineID to query the current Line ID</remarks>
  Public Function GetDialLine() As UInteger
    Try
      Dim LineIdentifier As Object
      ' Windows major version 6 and later keep the preferred line under a different key than older
      ' systems. SetDialLine uses the same split, so both methods must change together.
      If Environment.OSVersion.Version.Major >= 6 Then
        LineIdentifier = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Dialer").GetValue("Preferred Line")
      Else
        LineIdentifier = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Dialer\Redial").GetValue("AddrPOTS")
      End If
      ' A missing key throws, and a missing value gives Nothing, which CUInt turns into 0. So 0
      ' means no preferred line could be read.
      Return CUInt(LineIdentifier)
    Catch ex As Exception
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Set PermanentLineNumber of preferred line to redial or dial
  ''' </summary>
  ''' <remarks>You can use the "GetLines" and the returned LineInfo.PermanentLineID to query the current Line ID</remarks>
  Public Sub SetDialLine(ByVal PermanentLineNumber As UInteger)
    If Environment.OSVersion.Version.Major >= 6 Then
      ' CreateSubKey opens the key or creates it if missing. Storing the value as DWord lets
      ' GetDialLine read it back with CUInt.
      Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Dialer").SetValue("Preferred Line", PermanentLineNumber, Microsoft.Win32.RegistryValueKind.DWord)
    Else
      Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Dialer\Redial").SetValue("AddrPOTS", PermanentLineNumber, Microsoft.Win32.RegistryValueKind.DWord)
    End If
  End Sub
#End Region

#Region "DialNubmer"

  ''' <summary>
  ''' A Logic to support logging when dialing
  ''' </summary>
  Public Interface ILog
    Sub WriteLine(ByVal text As String)
    Sub [Error](message As String)
  End Interface

  Public Class DummyLoggerClass
    Implements ILog


    Public Sub WriteLine(text As String) Implements ILog.WriteLine
      System.Diagnostics.Trace.WriteLine(text)
    End Sub

    Public Sub [Error](message As String) Implements ILog.Error
      MessageBox.Show(message)
    End Sub
  End Class

  ''' <summary>
  ''' WriteLine goes to Trace and Error shows a message box, so dialing errors appear as dialogs
  ''' when no log is given.
  ''' </summary>
  Public dummyLogger As New DummyLoggerClass


  ''' <summary>
  ''' One instance exists per dialing attempt. It owns its own TAPI instance, line handle and call
  ''' handle, and its callback handles only its own events.
  ''' </summary>
  Private Class DialNumberCallbackParam

    Private log As ILog
    Public hLineApp As IntPtr
    Private strNumber As String
    Public dwApiVersion As UInt32

    Public hLine As UInt32
    Public hCall As UInt32

    Private dwNumDevs As UInteger = 0
    Private dwTAPIVersion As UInt32 = TAPI_CURRENT_VERSION

    ''' <summary>
    ''' Held in a field so the delegate given to TAPI lives as long as this instance does.
    ''' </summary>
    Private callbackDelegate As LineCallbackFuncDelegate

    Public Sub New(ByVal log As ILog)
      Me.log = log
      If Me.log Is Nothing Then Me.log = New DummyLoggerClass()
    End Sub

    ''' <summary>
    '''       Begin dialing a number on a specific permanent line
    ''' </summary>
    Friend Sub Start(ByVal permanentLineId As UInteger, ByVal strNumber As String)
      Me.strNumber = strNumber


      Dim LineInitializeParams As New LINEINITIALIZEEXPARAMS
      LineInitializeParams.dwTotalSize = Convert.ToUInt32(Marshal.SizeOf(LineInitializeParams))
      LineInitializeParams.dwOptions = LINEINITIALIZEEXOPTION_USEHIDDENWINDOW

      dwTAPIVersion = TAPI_CURRENT_VERSION
      log.WriteLine("init lines")
      ' Storing the delegate before lineInitializeEx keeps it reachable after Start returns, while
      ' TAPI may still call it.
      Me.callbackDelegate = AddressOf LineCallbackFunc
      Dim lReturn As Integer = lineInitializeEx(Me.hLineApp, IntPtr.Zero, Me.callbackDelegate, "eAgentur.Net", dwNumDevs, dwTAPIVersion, LineInitializeParams)
      CheckResult("DialNumberOnLine,lineInitializeEx", lReturn)
      log.WriteLine(String.Format("dwNumDevs={0} = 0x{1:x}", dwNumDevs, dwTAPIVersion))

      If dwNumDevs > 0 Then
        For iDev As UInteger = 0 To dwNumDevs - 1
          ' Reset for each device so the previous device's version is not logged or used for this
          ' one.
          dwApiVersion = 0
          Dim ExtensionID As New LINEEXTENSIONID
          lReturn = lineNegotiateAPIVersion(Me.hLineApp, iDev, &H10003, TAPI_CURRENT_VERSION, Me.dwApiVersion, ExtensionID)
          ' Devices whose negotiation fails are skipped without logging.
          If lReturn = 0 Then
            log.WriteLine(String.Format("{2}: dwApiVersion=0x{0:x} ExtensionID.dwExtensionID0={1}, lReturn={3}", Me.dwApiVersion, ExtensionID.dwExtensionID0, iDev, lReturn))

            Dim LineInfo = mdTelephony.GetDevCaps(Me.hLineApp, iDev, Me.dwApiVersion, log)
            ' The loop stops at the first device with a matching permanent ID. If none matches, no
            ' call is placed.
            If (LineInfo.PermanentLineID = permanentLineId) Then
              log.WriteLine("found line " & LineInfo.Name)
              ' Me.dwApiVersion now holds the version negotiated for this device, which lineOpen
              ' in Dial uses.
              Me.Dial(iDev, strNumber)
              Return
            End If
          End If
        Next
      End If
    End Sub

    Public Sub LineCallbackFunc(ByVal dwDevice As UInteger, ByVal dwMsg As UInteger, ByVal dwCallbackInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr, ByVal dwParam3 As IntPtr)
      ' msgName is used only for the log line in Case Else.
      Dim msgName As String = "unknown message " & dwMsg.ToString
      Select Case dwMsg
        Case LINE_CALLSTATE
          msgName = "LINE_CALLSTATE"
        Case LINE_CLOSE
          msgName = "LINE_CLOSE"
        Case LINE_CALLINFO
          msgName = "LINE_CALLINFO"
        Case LINE_DEVSPECIFICFEATURE
          msgName = "LINE_DEVSPECIFICFEATURE"
        Case LINE_REPLY
          msgName = "LINE_REPLY"
      End Select

      Select Case dwMsg
        ' Releases everything this instance owns, in this order: the line, then the TAPI instance,
        ' then the list entry that kept the callback delegate alive.
        Case LINE_CLOSE
          log.WriteLine("LINE_CLOSE")
          ' A value of 0 means the line was never opened or is already closed.
          If Me.hLine <> 0 Then
            lineClose(Me.hLine)
          End If
          Me.hLine = 0
          lineShutdown(Me.hLineApp)
          Me.hLineApp = IntPtr.Zero
          outstandingCallbacks.Remove(Me)
          Exit Sub

        Case LINE_DEVSPECIFICFEATURE
          Dim param1 As IntPtr
          param1 = dwParam1
          log.WriteLine("received LINE_DEVSPECIFICFEATURE message: DeviceSpecific1=" & param1.ToInt32().ToString("X"))
          Exit Sub

        Case LINE_REPLY
          Dim requestID As UInt32
          ' dwParam1 carries the request ID returned by the asynchronous call, and dwParam2
          ' carries its result.
          requestID = dwParam1.ToInt64()

          Dim lReturn As UInt32
          lReturn = dwParam2.ToInt64()

          log.WriteLine("received LINE_REPLY message: Status=" & lReturn.ToString("X") & " idRequest=" & requestID.ToString())

          ' The & suffix makes this a Long literal, 2147483692, so it compares correctly with the
          ' unsigned lReturn. As an Integer it would be negative and never equal.
          If lReturn = &H8000002C& Then
            'line is busy
            log.[Error]("Die Leitung ist derzeit belegt")
            Exit Sub
          End If
          If lReturn <> 0 Then
            log.[Error]("Wählen ist aktuell nicht möglich. Fehler " & lReturn.ToString("X"))
            Exit Sub
          End If

        Case Else
          log.WriteLine("received " & msgName)
      End Select
    End Sub

    Friend Sub Dial(ByVal dwDeviceID As UInteger, ByVal strNumber As String)
      Dim hWnd As New IntPtr
      Dim MediaMode As Integer = LINEMEDIAMODE_INTERACTIVEVOICE
      ' LINECALLPRIVILEGE_NONE takes no ownership of incoming calls, while outgoing calls remain
      ' allowed. hWnd is zero and is passed as the callback instance, and Nothing gives 0 for
      ' dwExtVersion.
      Dim lReturn = lineOpen(Me.hLineApp, dwDeviceID, Me.hLine, Me.dwApiVersion, Nothing, hWnd, LINECALLPRIVILEGE_NONE, MediaMode, IntPtr.Zero)
      log.WriteLine("lineOpen returned: " & lReturn.ToString("X"))
      Try
        ' lineMakeCall is tried only after lineOpen succeeds. Errors from either call are reported
        ' through log.Error, not thrown.
        CheckResult("lineOpen", lReturn)
        OnLineOpen()
      Catch ex As Exception
        log.[Error](ex.Message)
      End Try
    End Sub

    Friend Sub OnLineOpen()
      log.WriteLine("OnLineOpen")
      ' A positive return is an asynchronous request ID, not an error. The result arrives later as
      ' LINE_REPLY in LineCallbackFunc.
      Dim lReturn = lineMakeCall(Me.hLine, Me.hCall, strNumber, 0, IntPtr.Zero)

      log.WriteLine("lineMakeCall returned: " & lReturn.ToString("X"))

      Try
        CheckResult("lineMakeCall", lReturn)
      Catch ex As Exception
        log.[Error](ex.Message)
      End Try
    End Sub
  End Class

  ''' <summary>
  ''' When remote dialling is allowed and the RDP helper picks the client, the number is dialled on
  ''' the client machine. Otherwise it is dialled locally.
  ''' </summary>
  Public Sub DialNumber(ByVal strNumber As String, ByVal strPerson As String, Optional ByVal allowRDPRemoteDialling As Boolean = True)
    If allowRDPRemoteDialling AndAlso clRDPClientHelper.ShouldOpenOnRDPClient("dial") Then
      ' This script runs on the client and calls mdTelephony.DialNumber there. Its method name
      ' must match the "RemoteDial" argument below.
      Dim telephonyModuleLines = {"Module mdTelepony_RemoteDialHelper" & vbCrLf &
                                  "   Public Class RemoteDialHelper" & vbCrLf &
                                  "   Inherits mimevelRDPClientAddIn.RemoteScriptBase" & vbCrLf &
                                  "      Public Sub RemoteDial(strNumber As String, strPerson As String)" & vbCrLf &
                                  "         mdTelephony.DialNumber(strNumber, strPerson)" & vbCrLf &
                                  "      End Sub" & vbCrLf &
                                  "   End Class" & vbCrLf &
                                  "End Module " & vbCrLf
                                 }
      ' strNumber and strPerson are passed as the arguments of RemoteDial, in that order.
      clRDPClientHelper.ExecuteScriptTextOnClient(Nothing, telephonyModuleLines, "RemoteDial", strNumber, strPerson)
    Else
      DialNumberLocally(strNumber, strPerson)
    End If
  End Sub

  Public Sub DialNumberLocally(ByVal strNumber As String, ByVal strPerson As String)
    Dim strError As String = Nothing
    Dim lngResult As Integer = 0

    ' Hands the number to the system dialing application. This module does not own or track the
    ' resulting call.
    lngResult = tapiRequestMakeCall(strNumber, SoftwareName, strPerson, "") 'Return Value should be defined as 0

    Select Case lngResult
      Case TAPIERR_NOREQUESTRECIPIENT
        strError = "Error dialing number : No Windows Telephony dialing application is running and none could be started."
      Case TAPIERR_REQUESTQUEUEFULL
        strError = "Error dialing number : The queue of pending Windows Telephony dialing requests is full."
      Case TAPIERR_INVALDESTADDRESS
        strError = "Error dialing number : The phone number is not valid."
      Case 0
        'NoError
      Case Else
        strError = "Error dialing number : Unknown error."
    End Select

    ' In Visual Basic, Nothing equals an empty string, so strError left as Nothing on success does
    ' not throw.
    If strError <> "" Then
      Throw New Exceptions.MimevelException(strError)
    End If

  End Sub

  ''' <summary>
  ''' Entries are removed only on LINE_CLOSE in LineCallbackFunc.
  ''' </summary>
  Private outstandingCallbacks As New List(Of DialNumberCallbackParam) 'Needed to prevent GC from collecting callback delegate!

  Public Sub DialNumberOnLine(ByVal permanentLineId As UInteger, ByVal strNumber As String, ByVal log As ILog)
    ' The instance is added before Start so it and its delegate are reachable before TAPI can call
    ' back.
    Dim param = New DialNumberCallbackParam(log)
    outstandingCallbacks.Add(param)
    param.Start(permanentLineId, strNumber)
  End Sub

  ''' <summary>
  ''' Only negative values are errors. Zero and positive values, such as asynchronous request IDs
  ''' from lineMakeCall, pass through.
  ''' </summary>
  Private Sub CheckResult(ByVal [function] As String, ByVal lngResult As Integer)
    If lngResult < 0 Then
      Dim strError As String = [function] & ": Error dialing number: "
      Select Case lngResult
        Case LINEERR_INVALLINEHANDLE
          Throw New Exceptions.MimevelException(strError & "Line handle invalid")
        Case LINEERR_INVALMEDIAMODE
          Throw New Exceptions.MimevelException(strError & "Invalid media mode")
        Case LINEERR_NODEVICE
          Throw New Exceptions.MimevelException(strError & "No device")
        Case LINEERR_NOMEM
          Throw New Exceptions.MimevelException(strError & "Operation failed")
        Case TAPIERR_NOREQUESTRECIPIENT
          Throw New Exceptions.MimevelException(strError & "No Windows Telephony dialing application is running and none could be started.")
        Case TAPIERR_REQUESTQUEUEFULL
          Throw New Exceptions.MimevelException(strError & "The queue of pending Windows Telephony dialing requests is full.")
        Case TAPIERR_INVALDESTADDRESS
          Throw New Exceptions.MimevelException(strError & "The phone number is not valid.")
        Case Else
          Throw New Exceptions.MimevelException(strError & "Unknown error: " & lngResult.ToString("X"))
      End Select
    End If
  End Sub

  ''' <summary>
  ''' Column 0 holds the line name and column 1 the permanent ID as text. With no lines the bounds
  ''' are (-1, 1), which gives an empty array.
  ''' </summary>
  Public Function GetPhoneLines() As String(,)
    Dim lines = GetLines()
    Dim returnArray(lines.Count - 1, 1) As String
    For i = 0 To lines.Count - 1
      returnArray(i, 0) = lines(i).Name
      returnArray(i, 1) = lines(i).PermanentLineID.ToString
    Next
    Return returnArray
  End Function
#End Region
End Module
