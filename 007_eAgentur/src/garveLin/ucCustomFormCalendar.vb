' Adapts the calendar control to the custom-form control interface. Name handling is delegated to
' a per-instance clCustomFormControlExtension, TypeName reports "Calendar", and SetFocus selects
' the control.
Imports eAgentur
Namespace Global.garveLin
Public Class ucCustomFormCalendar
    Inherits ucCalendar
    Implements ICustomFormControl

    Public ToolTipText As String

    ''' <summary>
    ''' Created with a reference to this control; ControlName reads and writes this object's Name,
    ''' so the two always agree.
    ''' </summary>
    Private moExtension As New clCustomFormControlExtension(Me)

    Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Data() As Object Implements ICustomFormControl.Data
        Get
            'not Implemented
            Return "hi"
        End Get
        Set(ByVal value As Object)
            'not Implemented
        End Set
    End Property

    Public ReadOnly Property TypeName() As String Implements ICustomFormControl.TypeName
        Get
            Return "Calendar"
        End Get
    End Property

    Public Property ControlName() As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(ByVal value As String)
            Extension.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows rather than overrides the base SetFocus, so only the interface call and direct calls
    ''' on this type reach Select.
    ''' </summary>
    Public Shadows Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub


End Class
End Namespace
