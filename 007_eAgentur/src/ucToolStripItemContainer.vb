''' <summary>
''' Hosts a control of the program in a tool strip or status strip (search box, date box, text box,
''' combo box for toolbars); Data is the hosted control's value and Change tells of its changes.
''' </summary>
Public Class ucToolStripItemContainer
    Inherits ToolStripControlHost

    Public Event Change(sender As Object, e As EventArgs)

    Public Sub New(oControl As Control)
        MyBase.New(oControl)
    End Sub

    Public Overridable Property Data As Object
        Get
            If TypeOf Control Is ICustomFormControl Then Return DirectCast(Control, ICustomFormControl).Data
            Return Control.Text
        End Get
        Set(value As Object)
            If TypeOf Control Is ICustomFormControl Then
                DirectCast(Control, ICustomFormControl).Data = value
            Else
                Control.Text = MakeText(value)
            End If
        End Set
    End Property

    Public Sub RaiseEventChange(sender As Object, e As EventArgs)
        RaiseEvent Change(sender, e)
    End Sub
End Class
