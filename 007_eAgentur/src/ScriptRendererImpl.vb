Imports System
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports eAgentur.Net.Tools.Uniscribe

Partial Friend Class ScriptRendererImpl
	''' <summary>
	''' Written in hex, this Integer literal equals -1; Analyze passes it to ScriptStringAnalyse
	''' right after the text.
	''' </summary>
	Private Const UTF16_CHARSET As Integer = &HFFFFFFFF
	''' <summary>
	''' State from the latest Init; members that draw, measure or set colours go through it, so they
	''' throw until Init has succeeded.
	''' </summary>
	Private data As DisposableData
	''' <summary>
	''' GDI SetTextAlign flags; GetTextAlignSettings combines one horizontal flag with TA_TOP, so
	''' the anchor point marks the top edge of the text.
	''' </summary>
	Private Const TA_LEFT As Integer = 0
	Private Const TA_CENTER As Integer = 6
	Private Const TA_RIGHT As Integer = 2
	Private Const TA_TOP As Integer = 0
	Private Const TA_BOTTOM As Integer = 8
	Private Const TA_BASELINE As Integer = 24
	''' <summary>
	''' Exposes a raw HDC as an IDeviceContext; ReleaseHdc and Dispose do nothing, so the wrapper
	''' does not own the handle and whoever obtained it must release it.
	''' </summary>
	Friend Class HDCWrapper
		Implements System.Drawing.IDeviceContext
		Private hdc As IntPtr
		Public Sub New(hdc As IntPtr)
			Me.hdc = hdc
		End Sub
		Public Function GetHdc() As IntPtr Implements System.Drawing.IDeviceContext.GetHdc
			Return Me.hdc
		End Function

		Public Sub ReleaseHdc() Implements System.Drawing.IDeviceContext.ReleaseHdc
		End Sub
		Public Sub Dispose() Implements System.IDisposable.Dispose
		End Sub
	End Class

    Public Property TextColor As Color
        Get
            Return data.textColor
        End Get
        Set(ByVal value As Color)
            ' The setter pushes the colour to the DC at once, so it needs data from Init; the
            ' getter returns the cached value rather than reading the DC.
            data.textColor = value
            GDI.SetTextColor(data.hdc, value)
        End Set
    End Property
    Public Property BackgroundColor As Color
        Get
            Return data.backgroundColor
        End Get
        Set(ByVal value As Color)
            ' DrawText also reads this value to choose between painting the background (Opaque)
            ' and leaving it transparent.
            data.backgroundColor = value
            GDI.SetBkColor(data.hdc, value)
        End Set
    End Property
    Public Function Init(gfx As Graphics, font As Font, color As Color, backgroundColor As Color) As DisposableData
        Try
            ' Save is taken before GetHdc because the Graphics cannot be used while its HDC is
            ' held; initializer assignments run in the order written.
            Dim newData As New DisposableData() With {.gfx = gfx, .savedDc = gfx.Save(), .hdc = gfx.GetHdc()}

            ' ToHfont creates a new GDI font; the font it replaces is stored so Dispose can select
            ' it back and delete the created one.
            newData.oldFont = GDI.SelectObject(newData.hdc, font.ToHfont())
            ' data is assigned before the colours are set because both setters write through
            ' data.hdc.
            data = newData

            Me.TextColor = color
            Me.BackgroundColor = backgroundColor

            Return data
        Catch ex As Exception
            ' Any failure returns Nothing; data keeps its previous value unless the failure came
            ' after the assignment above.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the current analysis with one for str and records str as data.Text; for Nothing or
    ''' empty input it returns False with no new analysis built.
    ''' </summary>
    Public Function Analyze(str As String) As Boolean
        data.Text = str
        ' Freed before the empty check, so even a False result discards the previous string's
        ' analysis.
        data.ssa.Free()
        If str Is Nothing OrElse str.Length = 0 Then
            Return False
        End If

        Dim flags = Core.StringAnalysisFlags.Glyphs

        ' Shapes the text against the font currently selected into data.hdc, so the analysis
        ' matches the font Init chose.
        Dim ssa = garveLin.Net.Tools.Uniscribe.USP.ScriptStringAnalyse(
                data.hdc,
                str, 'text
                UTF16_CHARSET, 'cch
                flags,
                0, 'requestedWidth
                Nothing,
                Nothing,
                Nothing,
                IntPtr.Zero,
                Nothing
        )
        data.ssa = ssa

        Return True

    End Function
    ''' <summary>
    ''' Draws the current analysis, passing 0 for both selection bounds.
    ''' </summary>
    Public Sub DrawText(rc As Rectangle, textAlign As HorizontalAlignment)
        DrawText(rc, 0, 0, textAlign)
    End Sub

    ''' <summary>
    ''' Returns the SetTextAlign flags in x and the anchor point in y. For Left=10, Right=110,
    ''' Top=5, Center gives the point (60, 5) with flags 6, and Right gives (110, 5) with flags 2.
    ''' Any other value keeps the rect's location with flags 0.
    ''' </summary>
    Private Function GetTextAlignSettings(layoutRect As Rectangle, textAlign As HorizontalAlignment) As (x As Integer, y As Point)
        Dim lStartPoint As Point = layoutRect.Location
        Dim textAlignment = 0

        Select Case textAlign
            Case HorizontalAlignment.Left
                lStartPoint = New Point(layoutRect.Left, layoutRect.Top)
                textAlignment = TA_LEFT
            Case HorizontalAlignment.Center
                lStartPoint = New Point((layoutRect.Left + layoutRect.Right) \ 2, layoutRect.Top)
                textAlignment = TA_CENTER
            Case HorizontalAlignment.Right
                lStartPoint = New Point(layoutRect.Right, layoutRect.Top)
                textAlignment = TA_RIGHT
        End Select

        Return (textAlignment Or TA_TOP, lStartPoint)
    End Function

    ''' <summary>
    ''' Draws the current analysis clipped to rc and anchored per textAlign; it returns without
    ''' drawing when there is no valid analysis.
    ''' </summary>
    Public Sub DrawText(rc As Rectangle, selectionStartChar As Integer, selectionEndChar As Integer, textAlign As HorizontalAlignment)
        If Not data.ssa.IsValid Then
            Return
        End If

        Dim layoutRect As New Core.Rect(rc)
        Dim flags = Core.StringOutFlags.Clipped

        ' A non-transparent background adds Opaque, so the clip rectangle is filled with the
        ' background colour behind the text.
        If Me.BackgroundColor <> Color.Transparent Then
            flags = flags Or Core.StringOutFlags.Opaque
        End If

        Dim lStringAlign = GetTextAlignSettings(rc, textAlign)

        ' The previous alignment is kept and restored after drawing, leaving the DC as it was for
        ' other GDI calls.
        Dim alignOld = GDI.SetTextAlign(data.hdc, lStringAlign.x)

        USP.ScriptStringOut(data.ssa, lStringAlign.y.X, lStringAlign.y.Y, flags, layoutRect, selectionStartChar, selectionEndChar, False)

        GDI.SetTextAlign(data.hdc, alignOld)
    End Sub

    ''' <summary>
    ''' DrawText for our RichTextBox simulation containing only one line (and does not wrap)
    ''' </summary>
    Public Sub DrawEditControlText(str As String, rc As Rectangle, multiline As Boolean, textAlign As HorizontalAlignment)
        Dim lStringAlign = GetTextAlignSettings(rc, textAlign)
        Dim alignOld = GDI.SetTextAlign(data.hdc, lStringAlign.x)

        If multiline Then
            Throw New NotSupportedException("Derzeit nicht fertig implementiert!")
        Else
            ' Analyzes str itself, replacing the earlier analysis and data.Text before drawing.
            Analyze(str)

            Dim flags = Core.StringOutFlags.Clipped

            If Me.BackgroundColor <> Color.Transparent Then
                flags = flags Or Core.StringOutFlags.Opaque
            End If

            ' Unlike DrawText, this passes -1 for both selection bounds.
            USP.ScriptStringOut(data.ssa, lStringAlign.y.X, lStringAlign.y.Y, flags, New Core.Rect(rc), -1, -1, False)
        End If

        GDI.SetTextAlign(data.hdc, alignOld)
    End Sub

    ''' <summary>
    ''' Returns the x offset of the position at str.Length, which is the width of the whole string;
    ''' trailing picks the trailing or leading edge of that position. Empty input gives 0 without
    ''' analysing, and any exception gives 10.
    ''' </summary>
    Public Function MeasureWidth(str As String, trailing As Boolean) As Integer
        If str Is Nothing OrElse str.Length = 0 Then
            Return 0
        End If
        Try
            Analyze(str)
            Dim poswidth As Integer = USP.ScriptStringCPtoX(data.ssa, str.Length, trailing)
            Return poswidth
        Catch tx As Exception
            Return 10
        End Try
    End Function

    Friend Sub ExtTextOut(text As String, layoutRect As Rectangle)
        Dim lay As New Core.Rect(layoutRect)
    End Sub


    Partial Public Class DisposableData
        Implements IDisposable
        ''' <summary>
        ''' Everything Init took or changed, kept together so Dispose can reverse it; gfx and hdc
        ''' belong to the caller's Graphics.
        ''' </summary>
        Friend gfx As Graphics
        Friend hdc As IntPtr
        Friend ssa As Core.ScriptStringAnalysis
        Friend oldFont As IntPtr
        Friend textColor As Color
        Friend backgroundColor As Color
        Friend savedDc As Drawing.Drawing2D.GraphicsState
        Public Property Text As String

        ''' <summary>
        ''' Ends the Init state: frees the analysis, puts the old font back (deleting the one Init
        ''' made), releases the HDC and restores the graphics.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ssa.Free()
            GDI.DeleteObject(GDI.SelectObject(hdc, oldFont))
            ' The HDC is released before Restore because the Graphics refuses other calls while
            ' its HDC is out.
            gfx.ReleaseHdc(hdc)
            gfx.Restore(savedDc)
        End Sub
    End Class

End Class
