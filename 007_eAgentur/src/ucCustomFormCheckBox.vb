''' <summary>
''' Ersatz für VB.CheckBox
''' </summary>
''' <remarks>
''' Basiert darauf, dass es einfach ein CheckBox Control gibt.
''' Über die Eigenschaften wird alles weitere abgewickelt.
''' </remarks>
Public Class ucCustomFormCheckBox
    Inherits CheckBox
    Implements ICustomFormControl


    Public ToolTipText As String

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contains the ICustomFormControl ControlName property that identifies the 
    ''' control within the custom form that owns it
    ''' </summary>
    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    ''' <summary>
    ''' Created with this control as its owner. ControlName reads and writes this extension's Name,
    ''' which is separate from Control.Name.
    ''' </summary>
    Private moExtension As New clCustomFormControlExtension(Me)


    ''' <summary>
    ''' Reading returns Checked as a boxed Boolean. Writing converts any value with MakeBool before
    ''' setting Checked.
    ''' </summary>
    Public Shadows Property Data() As Object Implements ICustomFormControl.Data
        Get
            Return MyBase.Checked
        End Get
        Set(ByVal value As Object)
            MyBase.Checked = mdTypes.MakeBool(value)
        End Set
    End Property


    ''' <summary>
    ''' Typed access to the same Checked state that Data exposes untyped.
    ''' </summary>
    Public Property Value As Boolean
        Get
            Return Checked
        End Get
        Set(value As Boolean)
            Checked = value
        End Set
    End Property


    Public Property Caption As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property


    ''' <summary>
    ''' Fixed type tag reported to the custom form, independent of the .NET class name.
    ''' </summary>
    Public ReadOnly Property TypeName() As String Implements ICustomFormControl.TypeName
        Get
            Return "CheckBox"
        End Get
    End Property


    Public Property ControlName() As String Implements ICustomFormControl.ControlName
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


    Public Sub New()
        MyBase.New()
        DoubleBuffered = True

        ' Theme styles are added only under a custom theme. DoubleBuffered is set either way.
        If clTheme.IsSystemTheme = False Then
            SetStyle(clTheme.Current.GetControlStyles(Me), True)
        End If
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        If clTheme.IsSystemTheme Then
            MyBase.OnPaint(pevent)
        Else
            ' Painting is delegated entirely to the theme, through the same call
            ' MimevelControlsCheckBox uses.
            clTheme.Current.PaintCheckBox(Me, pevent)
        End If
    End Sub
End Class
