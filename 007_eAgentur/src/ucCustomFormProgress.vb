''' <summary>
''' Wraps the special progress control as a custom-form control, mapping its form data to the
''' progress value. Name handling goes through the shared control extension.
''' </summary>
Public Class ucCustomFormProgress

    Inherits ucSpecialProgress
    Implements ICustomFormControl

    Private moExtension As New clCustomFormControlExtension(Me)

    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            ' Returns Nothing when no progress object is present.
            Return Progress?.Progress
        End Get
        Set(value As Object)
            ' The value is converted to an integer and set with an empty text. Without a progress
            ' object, the write is dropped.
            Progress?.SetProgress(mdTypes.MakeInt(value), "")
        End Set
    End Property

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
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

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "Progress"
        End Get
    End Property

End Class
