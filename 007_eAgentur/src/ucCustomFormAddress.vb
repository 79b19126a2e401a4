''' <summary>
''' Shows an address identifier as a custom form control. Data reads and writes AddressID, and the
''' setter first passes the incoming value through MakeText. ControlName is stored as the Name of
''' the extension object created in the constructor. TypeName always reports "Address".
''' </summary>
Public Class ucCustomFormAddress
    Implements ICustomFormControl


    ''' <summary>
    ''' Extension hands this object out and ControlName keeps its name here, so it must be created
    ''' in the constructor before either is used.
    ''' </summary>
    Private moExtension As clCustomFormControlExtension


    Public Sub New()

        moExtension = New clCustomFormControlExtension(Me)

    End Sub


#Region "ICustomFormControl Interface"
#Region "Public Functions"
    Public Property Data() As Object Implements ICustomFormControl.Data
        Get
            Data = AddressID

        End Get
        Set(value As Object)
            AddressID = MakeText(value)

        End Set
    End Property


    Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Extension = moExtension

        End Get
    End Property


    Public Property ControlName() As String Implements ICustomFormControl.ControlName
        Get
            ControlName = Extension.Name

        End Get
        Set(value As String)
            Extension.Name = value

        End Set
    End Property


    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()

    End Sub
#End Region


#Region "Read-Only Properties"
    Public ReadOnly Property TypeName() As String Implements ICustomFormControl.TypeName
        Get
            TypeName = "Address"

        End Get
    End Property
#End Region
#End Region
End Class
