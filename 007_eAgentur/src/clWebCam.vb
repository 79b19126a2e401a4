' Wraps a Video for Windows (AVICap) capture window that shows a live webcam preview inside a
' given parent window. The constructor only records the frame size and the parent handle. Start
' creates the child capture window, connects the capture driver and turns preview on. Terminate
' and Dispose signal the wait handle and disconnect the driver. Running is True after a successful
' Start until Terminate runs. The nested clWebCamList enumerates installed capture drivers by
' name.
Imports System.Text
Imports System.Threading

Public Class clWebCam
    Implements IDisposable
    ''' <summary>
    ''' Set by Terminate each time capture is stopped.
    ''' </summary>
    Private autoEvent As New AutoResetEvent(False)
    Private frameThread As Thread
    ''' <summary>
    ''' Handle of the capture window from capCreateCaptureWindowA; it stays zero until Start has
    ''' run, so messages sent earlier go to handle zero.
    ''' </summary>
    Private camHwnd As Integer
    Private parentHwnd As Integer
    Public Running As Boolean = False

    Private preferredFPSms As Integer
    Private camID As Integer
    Private m_frameWidth As Integer
    Private m_frameHeight As Integer
    ''' <summary>
    ''' The WM_CAP_ message numbers are offsets from WM_USER (&amp;H400), as the AVICap API defines
    ''' them.
    ''' </summary>
    Private Const WM_CAP_START As Integer = &H400
    Private Const WM_CAP_SET_CALLBACK_FRAME As Integer = WM_CAP_START + 5
    Private Const WM_CAP_DRIVER_CONNECT As Integer = WM_CAP_START + 10
    Private Const WM_CAP_DRIVER_DISCONNECT As Integer = WM_CAP_START + 11
    Private Const WM_CAP_DLG_VIDEODISPLAY As Integer = WM_CAP_START + 42
    Private Const WM_CAP_GET_VIDEOFORMAT As Integer = WM_CAP_START + 44
    Private Const WM_CAP_SET_VIDEOFORMAT As Integer = WM_CAP_START + 45
    Private Const WM_CAP_SET_PREVIEW As Integer = WM_CAP_START + 50
    Private Const WM_CAP_SET_PREVIEWRATE As Integer = WM_CAP_START + 52
    Private Const WM_CAP_GRAB_FRAME As Integer = WM_CAP_START + 60
    Private Const WM_CAP_GRAB_FRAME_NOSTOP As Integer = WM_CAP_START + 61

    Private Declare Function SendMessage Lib "user32" Alias "SendMessage" (ByVal hWnd As Integer, ByVal wMsg As UInteger, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    Declare Unicode Function capCreateCaptureWindowA Lib "avicap32.dll" (ByVal lpszWindowName As String, ByVal dwStyle As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hwndParent As Integer, ByVal nID As Integer) As Integer
    Public Const WS_CHILD As Integer = &H40000000
    Public Const WS_VISIBLE As Integer = &H10000000
    Private Declare Unicode Function capGetDriverDescription Lib "avicap32.dll" (ByVal wDriverIndex As Integer, ByVal lpszName As StringBuilder, ByVal cbName As Integer, ByVal lpszVer As StringBuilder, ByVal cbVer As Integer) As Boolean

    Sub New(frameWidth As Integer, frameHeight As Integer, npreferredFPS As Integer, camID As Integer, nparentHwnd As Integer)
        m_frameWidth = frameWidth
        m_frameHeight = frameHeight
        parentHwnd = nparentHwnd
        Me.camID = camID
    End Sub

    Public Function Start() As Boolean
        Try
            ' The window is created visible as a child of parentHwnd at its top-left corner, sized
            ' to the requested frame dimensions.
            camHwnd = capCreateCaptureWindowA(ExeName, WS_VISIBLE Or WS_CHILD, 0, 0, m_frameWidth, m_frameHeight, parentHwnd, 0)
            ' Connects driver index 0, passed as wParam; a failed connect falls through to Return
            ' False without calling Terminate.
            If SendMessage(camHwnd, WM_CAP_DRIVER_CONNECT, 0, 0) Then

                ' The preview rate is given in milliseconds per frame, so 30 means roughly 33
                ' frames per second; preview mode 1 then starts drawing frames into the window.
                SendMessage(camHwnd, WM_CAP_SET_PREVIEWRATE, 30, 0)
                SendMessage(camHwnd, WM_CAP_SET_PREVIEW, 1, 0)
                Running = True
                Return True
            End If
        Catch ex As Exception
            ' An exception during creation or connection is handled through Terminate, and the
            ' method still returns False.
            Terminate()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Any failure while disconnecting is swallowed, so callers get no sign of whether a driver was
    ''' connected.
    ''' </summary>
    Public Sub Terminate()
        Try
            Running = False
            autoEvent.Set()
            SendMessage(camHwnd, WM_CAP_DRIVER_DISCONNECT, 0, 0)
        Catch ex As Exception
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the driver's video display dialog, which needs the driver connected by Start.
    ''' </summary>
    Public Sub ShowVideoDialog()
        SendMessage(camHwnd, WM_CAP_DLG_VIDEODISPLAY, 0, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Terminate()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Asks for driver descriptions at indexes 0 through 9 and adds each trimmed name to Devices in
    ''' index order. Indexes without a driver are skipped, so positions in Devices need not match
    ''' driver indexes; for example, with drivers at 0 and 2, Devices(1) is driver 2.
    ''' </summary>
    Public Class clWebCamList
        Public Devices As New List(Of String)(10)

        Public Sub New()
            Refresh()
        End Sub

        Public Sub Refresh()
            Dim szDeviceName As String = "".PadRight(100)
            Dim szDeviceVersion As String = "".PadRight(100)
            For i As Integer = 0 To 9
                Dim DeviceName As New StringBuilder(100)
                Dim DeviceVersion As New StringBuilder(100)
                If capGetDriverDescription(i, DeviceName, 100, DeviceVersion, 100) Then
                    szDeviceName = DeviceName.ToString()
                    szDeviceVersion = DeviceVersion.ToString
                    Devices.Add(szDeviceName.Trim)
                End If
            Next i
        End Sub

    End Class
End Class
