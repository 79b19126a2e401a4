''' <summary>
''' A borderless window, one for each kind of content, that shows a drop-down list (e.g. the
''' hits of a search box) below its field without taking the focus from it. It hides when the
''' window it belongs to is moved, resized or clicked on its frame.
''' </summary>
Public Class ucPopupDropdownForm(Of T As Control)
    Inherits Form

    Private Shared moInstance As ucPopupDropdownForm(Of T)

    Public Shared ReadOnly Property Instance As ucPopupDropdownForm(Of T)
        Get
            If moInstance Is Nothing OrElse moInstance.IsDisposed Then moInstance = New ucPopupDropdownForm(Of T)
            Return moInstance
        End Get
    End Property

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>Shows oContent in the drop-down at the screen point ptLocation.</summary>
    Public Sub ShowDropdown(ByVal oContent As T, ByVal ptLocation As Point)
        If Not Controls.Contains(oContent) Then
            Controls.Clear()
            oContent.Location = Point.Empty
            Controls.Add(oContent)
        End If
        Size = oContent.Size
        Location = ptLocation
        If Not Visible Then Show()
    End Sub

    ''' <summary>
    ''' Sees the messages of the program's windows first: a move, resize, activation or click on
    ''' a window frame closes the open drop-down. The message itself goes on (False).
    ''' </summary>
    Public Shadows Function PreProcessMessage(ByRef m As Message) As Boolean
        Const WM_SIZE As Integer = 5, WM_ACTIVATE As Integer = 6, WM_WINDOWPOSCHANGED As Integer = &H47, WM_NCLBUTTONDOWN As Integer = &HA1
        If Visible AndAlso m.HWnd <> Handle AndAlso (m.Msg = WM_SIZE OrElse m.Msg = WM_ACTIVATE OrElse m.Msg = WM_WINDOWPOSCHANGED OrElse m.Msg = WM_NCLBUTTONDOWN) Then Hide()
        Return False
    End Function
End Class
