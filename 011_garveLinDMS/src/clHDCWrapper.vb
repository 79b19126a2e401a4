' Wraps a raw GDI device-context handle so it can be passed wherever an IntPtr is expected and
' queried for device capabilities. The two subclasses differ only in where the handle comes from:
' one gets it from CreateCompatibleDC, the other from CreatePrinterDc. The protected constructor
' stores the handle once, and GetHDC, the widening conversion and GetCap all read that same value.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Public Class clScreenDC
    Inherits clHDCWrapper

    Public Sub New()
        ' Passing a zero handle asks GDI for a memory DC compatible with the application's current
        ' screen.
        MyBase.New(CreateCompatibleDC(System.IntPtr.Zero))
    End Sub

End Class

Partial Public Class clDummyPrinterDC
    Inherits clHDCWrapper

    Public Sub New()
        MyBase.New(CreatePrinterDc)
    End Sub

End Class

Partial Public Class clHDCWrapper
    Implements IDisposable

    ''' <summary>
    ''' Set only by the constructor, and never reassigned in this class.
    ''' </summary>
    Private HDC As IntPtr

    <DllImport("gdi32.dll")>
    Friend Shared Function GetDeviceCaps(
       hwnd As IntPtr,
       nIndex As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Friend Shared Function CreateCompatibleDC(
       hwnd As IntPtr
       ) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Friend Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Index values for GetDeviceCaps: the SIZE entries report millimetres, the RES entries pixels,
    ''' the LOGPIXELS entries pixels per inch.
    ''' </summary>
    Public Enum DeviceCap
        HORZSIZE = 4
        VERTSIZE = 6
        HORZRES = 8
        VERTRES = 10
        LOGPIXELSX = 88 '// Logical pixels/inch In X
        LOGPIXELSY = 90 '// Logical pixels/inch In Y
        DESKTOPVERTRES = 117
        DESKTOPHORZRES = 118
    End Enum

    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Friend Shared Function GlobalLock(hGlobal As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Friend Shared Sub GlobalUnlock(hGlobal As IntPtr)
    End Sub

    <System.Runtime.InteropServices.DllImport("kernel32.dll")>
    Friend Shared Sub GlobalFree(hGlobal As IntPtr)
    End Sub

    ''' <summary>
    ''' Sequential layout mirrors the Win32 DEVNAMES block, whose offsets count characters from the
    ''' start of the block to each string.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend NotInheritable Class DEVNAMES
        Public wDriverOffset As UInt16
        Public wDeviceOffset As UInt16
        Public wOutputOffset As UInt16
        Public wDefault As UInt16
    End Class

    <DllImport("gdi32.dll")>
    Friend Shared Function CreateDC(ByVal driver As String,
                                    ByVal device As String,
                                    ByVal port As String,
                                    ByVal devmode As IntPtr) As IntPtr
    End Function

    Protected Sub New(hdc As IntPtr)
        Me.HDC = hdc
    End Sub

    ''' <summary>
    ''' Lets a wrapper be handed straight to API calls that take an IntPtr; converting Nothing
    ''' throws NullReferenceException.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal screenDC As clHDCWrapper) As IntPtr
        Return screenDC.HDC
    End Operator

    Public Function GetHDC() As IntPtr
        Return HDC
    End Function

    ''' <summary>
    ''' The enum value is passed as the raw GetDeviceCaps index.
    ''' </summary>
    Public Function GetCap(cap As DeviceCap) As Integer
        Return GetDeviceCaps(GetHDC(), cap)
    End Function

End Class
