''' <summary>
''' Draws a label-based shape for custom forms, clipped to a region whose width depends on Style.
''' Style 0 widens the label to 2000 pixels and remembers the previous width, so switching styles
''' can restore it. Other controls find shapes by type to redraw over them.
''' </summary>
Public Class ucCustomFormShape
    Inherits Label
    Implements ICustomFormControl

    Public ToolTipText As String
    Private moExtension As New clCustomFormControlExtension(Me)
    Private mlStyle As Integer = 0
    Private mSize As Size

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Private Sub ucCustomFormShape_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Records the width, except when it is already the forced 2000, so the pre-widening width
        ' survives.
        mSize = New Size(If(Width = 2000, mSize.Width, Size.Width), Height)
        If mlStyle = 0 Then
            ' Setting Width here raises Resize again. Because the width is then 2000, mSize keeps
            ' the earlier width. E.g. 150 stays recorded while the label grows to 2000.
            Width = 2000
            ' Clips painting to the current bounds.
            Region = New Region(New Rectangle(New Point(), Size))
        ElseIf mlStyle = 1 Then
            Region = New Region(New Rectangle(New Point(), Size))
        End If
    End Sub

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return Nothing
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "Shape"
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(ByVal Value As String)
            Extension.Name = Value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub

    Public Property Style As Integer
        Get
            Return mlStyle
        End Get
        Set(ByVal value As Integer)
            mlStyle = value
            If Visible Then
                ' When visible, restores the remembered size and reapplies the new style's width
                ' and region. Hidden shapes only store the style.
                Size = mSize
                ucCustomFormShape_Resize(Me, Nothing)
            End If
        End Set
    End Property

    Public Sub New()
        DoubleBuffered = True
    End Sub

End Class
