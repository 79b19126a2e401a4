' Panel that takes part in the custom form framework through ICustomFormControl, holding an
' arbitrary Data payload and passing its naming through a per-instance extension object.
Imports System.Windows.Forms

Public Class ucPanel : Inherits Panel
    Implements ICustomFormControl

    Private moExtension As New clCustomFormControlExtension(Me)
    Private oData As Object = Nothing

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return oData
        End Get
        Set(ByVal value As Object)
            oData = value
        End Set
    End Property

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            ' This reads the extension's Name, which is separate from the control's own Name
            ' property.
            Return Me.Extension.Name
        End Get
        Set(ByVal value As String)
            Me.Extension.Name = value
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        ' Select moves focus to the panel under normal WinForms focus rules.
        Me.Select()
    End Sub

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "Panel"
        End Get
    End Property
End Class
