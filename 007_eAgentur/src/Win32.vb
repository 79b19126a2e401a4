Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Friend Class Win32

    '' Win32 message constants.
    Friend Const WM_SIZE As Integer = 5
    Friend Const WM_PAINT As Integer = 15
    Friend Const WM_WINDOWPOSCHANGING As Integer = &H46
    Friend Const WM_WINDOWPOSCHANGED As Integer = &H47
    Friend Const WM_NCPAINT As Integer = &H85
    Friend Const WM_NCCALCSIZE As Integer = &H83
    Friend Const WM_MOUSEWHEEL As Integer = &H20A
    Friend Const WM_PRINTCLIENT As Integer = &H318
    Friend Const WM_MOUSEMOVE As Integer = &H200
    Friend Const WM_LBUTTONDOWN As Integer = &H201
    Friend Const WM_LBUTTONUP As Integer = &H202

    ''' <summary>
    ''' Set in wParam of mouse messages while the left button is down.
    ''' </summary>
    Friend Const MK_LBUTTON As Integer = 1

    Friend Const WVR_VALIDRECTS As Integer = &H400
    ''' <summary>
    ''' &amp;H300 is horizontal (&amp;H100) and vertical (&amp;H200) redraw combined, as returned
    ''' from WM_NCCALCSIZE.
    ''' </summary>
    Friend Const WVR_REDRAW As Integer = &H300

    '' Win32 button message constants.
    Friend Const BM_CLICK As Integer = &HF5

    '' Returns the device context for the entire window, including title bar, menus, and scroll bars.
    <DllImport("user32.dll")>
    Friend Shared Function GetWindowDC(ByVal hWnd As IntPtr) As IntPtr
    End Function


    '' Define GetDCEx constants and definitions.
    <DllImport("user32.dll")>
    Friend Shared Function GetDCEx(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal flags As Integer) As IntPtr
    End Function


    '' ReleaseDC releases a device context DC.
    <DllImport("user32.dll")>
    Friend Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As IntPtr
    End Function

    '' SendMessage simply sends a Win32 message.
    Friend Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    '' Win32 function for retrieving the update region for a given window.
    Friend Declare Auto Function GetUpdateRgn Lib "user32.dll" (ByVal handleRef1 As HandleRef, ByVal handleRef2 As HandleRef, ByVal fErase As Boolean) As Integer


    '' GetDC retrieves a handle to a display device context (DC) for the client area of a specified window
    Friend Declare Auto Function GetDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr

    '' BeginPaint prepares the specified window for painting and fills a PAINTSTRUCT structure with information about the painting.
    Friend Declare Auto Function BeginPaint Lib "user32.dll" (hwnd As HandleRef, ByRef lpPaint As PAINTSTRUCT) As IntPtr

    '' EndPaint marks the end of painting in the specified window. This function is required for each call to the BeginPaint function, but only after painting is complete.
    Friend Declare Auto Sub EndPaint Lib "user32.dll" (hwnd As HandleRef, ByRef lpPaint As PAINTSTRUCT)

    Friend Declare Auto Function GetWindow Lib "user32.dll" (hwnd As HandleRef, windowId As Int32) As IntPtr

    Friend Declare Auto Function GetClipRgn Lib "user32.dll" (hwnd As HandleRef, region As IntPtr) As Int32

    Friend Declare Auto Function SaveDC Lib "gdi32.dll" (hWnd As HandleRef) As IntPtr
    Friend Declare Auto Function RestoreDC Lib "gdi32.dll" (hWnd As HandleRef, hDC As IntPtr) As Boolean

    Friend Declare Auto Function CreateRectRgn Lib "gdi32.dll" (left As Integer, top As Integer, right As Integer, bottom As Integer) As IntPtr
    ''' <summary>
    ''' HandleRef keeps its wrapper object from being collected until the native call returns.
    ''' </summary>
    Friend Declare Auto Function DeleteObject Lib "gdi32.dll" (handleRef As HandleRef) As Boolean
    <Runtime.InteropServices.DllImport("user32.dll")>
    Friend Shared Sub SetWindowPos(
        hWnd As IntPtr,
        hWndInsertAfter As IntPtr,
        left As Integer,
        top As Integer,
        width As Integer,
        height As Integer,
        flags As UInteger)
    End Sub

    '' This structure is used in the WM_NCCALCSIZE message.
    Friend Structure NCCALCSIZE_PARAMS
        Public rgrc0 As RECT
        Public rgrc1 As RECT
        Public rgrc2 As RECT
    End Structure

    ''' <summary>
    ''' The field order follows the native PAINTSTRUCT and must not change. Boolean fields marshal
    ''' as 4-byte Win32 BOOL.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure PAINTSTRUCT
        Public hdc As IntPtr
        Public fErase As Boolean
        Public rcPaint As RECT
        Public Restore As Boolean
        Public fIncUpdate As Boolean
        Private rgbReserved As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential), ComVisible(True), ComConversionLoss()>
    Public Structure RECT
        Public left As Int32
        Public top As Int32
        Public right As Int32
        Public bottom As Int32
    End Structure

    Friend Class WindowsRegion
        Implements IDisposable
        Private dropDownRect As Rectangle

        Public Sub New(dropDownRect As Rectangle)
            Me.dropDownRect = dropDownRect
        End Sub

        Public ReadOnly Property HRegion As IntPtr
            Get
                Return IntPtr.Zero
            End Get
        End Property

#Region "IDisposable Support"
        Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                Me.disposedValue = True
            End If
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            System.GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

    Friend Class DeviceContext
        Implements IDisposable

#Region "IDisposable Support"
        Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                Me.disposedValue = True
            End If
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            System.GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

    Friend Class WindowsGraphics
    End Class

    Friend Class BeginPaintScope
        Implements IDisposable
        Private ReadOnly _paintStruct As PAINTSTRUCT

        Private _HDC As HandleRef
        Private _HWND As HandleRef
        Private Readonly saveddDcState As IntPtr

        Public ReadOnly Property HDC As HandleRef
            Get
                Return _HDC
            End Get
        End Property

        Public ReadOnly Property HWND As HandleRef
            Get
                Return _HWND
            End Get
        End Property

        Public ReadOnly Property PaintRectangle As Rectangle
            Get
                ' The right and bottom edges of rcPaint are exclusive, so left 10 and right 50
                ' give a width of 40.
                Return System.Drawing.Rectangle.FromLTRB(Me._paintStruct.rcPaint.left, Me._paintStruct.rcPaint.top, Me._paintStruct.rcPaint.right, Me._paintStruct.rcPaint.bottom)
            End Get
        End Property

        Public Sub New(hwnd As HandleRef)
            ' A ReadOnly field may still be passed ByRef inside the constructor, which is how
            ' BeginPaint fills _paintStruct.
            Dim hdc As IntPtr = BeginPaint(hwnd, Me._paintStruct)
            Me._HDC = New HandleRef(Me, hdc)
            ' The DC state is saved straight after BeginPaint, so Dispose can undo selections or
            ' clipping made while painting.
            Me.saveddDcState = SaveDC(Me.HDC)
            Me._HWND = hwnd
        End Sub


        Public Sub Dispose()
            ' RestoreDC runs before EndPaint because the DC from BeginPaint is not valid after
            ' EndPaint. Each scope pairs one BeginPaint with one EndPaint, so dispose it exactly
            ' once.
            RestoreDC(HDC, saveddDcState)
            EndPaint(HWND, Me._paintStruct)
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Owns one GDI region handle. Dispose deletes it unless the handle is zero or
    ''' RelinquishOwnership was called.
    ''' </summary>
    Friend Class RegionScope
        Implements IDisposable
        Private _region As HandleRef

        Public Property region As HandleRef
            Get
                Return Me._region
            End Get
            Set(value As HandleRef)
                Me._region = value
            End Set
        End Property

        Public Sub New(rectangle As Rectangle)
            Me.region = New HandleRef(Me, CreateRectRgn(rectangle.X, rectangle.Y, rectangle.Right, rectangle.Bottom))
        End Sub

        Public Sub New(x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
            Me.region = New HandleRef(Me, CreateRectRgn(x1, y1, x2, y2))
        End Sub

        Public Sub New(hdc As HandleRef)
            Dim hRgn As IntPtr = CreateRectRgn(0, 0, 0, 0)

            ' GetClipRgn returns 1 when the DC has a clip region and copies it into hRgn. On 0 (no
            ' clip region) or -1 (error), the temporary region is deleted and the scope stays
            ' null.
            If GetClipRgn(hdc, hRgn) = 1 Then
                Me.region = New HandleRef(hdc, hRgn)
            Else
                DeleteObject(New HandleRef(Me, hRgn))
                Me.region = New HandleRef
            End If
        End Sub

        Public Sub New(region As Region, graphics As Graphics)
            ' An infinite region is kept as a zero handle, so Dispose deletes nothing.
            If region.IsInfinite(graphics) Then
                Me.region = New HandleRef
            Else
                ' GetHrgn creates a new handle, which this scope now owns.
                Me.region = New HandleRef(graphics, region.GetHrgn(graphics))
            End If
        End Sub

        Public Sub New(region As Region, hwnd As IntPtr)
            ' The Graphics is only needed for GetHrgn, and the region handle stays valid after it
            ' is disposed.
            Using graphics As Graphics = Graphics.FromHwndInternal(hwnd)
                Me.region = New HandleRef(hwnd, region.GetHrgn(graphics))
            End Using
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Me.region.Handle.ToInt64() = 0
            End Get
        End Property

        Public Function CreateGdiPlusRegion() As Region
            Return System.Drawing.Region.FromHrgn(Me.region.Handle)
        End Function

        ''' <summary>
        ''' After this call Dispose deletes nothing, and the caller becomes responsible for deleting
        ''' the region.
        ''' </summary>
        Public Sub RelinquishOwnership()
            Me.region = New HandleRef
        End Sub

        Public Sub Dispose()
            If Not Me.IsNull Then
                DeleteObject(Me.region)
            End If
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Dispose()
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Friend Enum RegionCombineMode
        DIFF
    End Enum

    Public Enum RegionFlags
        dummy
    End Enum

    ''' <summary>
    ''' Laid out like the structure lParam points to in WM_WINDOWPOSCHANGING and
    ''' WM_WINDOWPOSCHANGED, so keep the field order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure WINDOWPOS
        Public hWnd As IntPtr
        Public hWndInsertAfter As IntPtr
        Public x As Int32
        Public y As Int32
        Public cx As Int32
        Public cy As Int32
        Public flags As Int32
    End Structure

    '' /*Returns as an int, a LPARAM value composed of the the given two shorts.*/
    Friend Shared Function MakeLParam(x As Integer, y As Integer) As Integer
        ' x goes to the high 16 bits and y to the low 16 bits. For example, x=2 and y=3 give
        ' &H20003 (131075), and x=-1 and y=3 give -65533. CShort throws OverflowException when x
        ' is outside -32768 to 32767, while y is only masked.
        Return (CInt(CShort(x)) << 16) Or (y And &HFFFF)
    End Function
End Class
