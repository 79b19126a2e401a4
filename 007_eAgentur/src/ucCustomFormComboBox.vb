''' <summary>
''' SoftCombo as CustomFormComboBox
''' </summary>
Partial Public Class ucCustomFormComboBox
    Inherits ucSftCombo
    Implements ICustomFormControl
    Implements IHasDefaultValue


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
    ''' Created with this control as its owner. ControlName reads and writes this extension's Name
    ''' rather than Control.Name.
    ''' </summary>
    Private moExtension As New clCustomFormControlExtension(Me)


    Public Overloads Property Data() As Object Implements ICustomFormControl.Data
        Get
            ' Returns the selected key, not the displayed text.
            Return SelectedKey
        End Get
        Set(ByVal value As Object)
            ' Nothing is passed through unchanged. Any other value becomes text before it is
            ' matched as a key.
            SelectedKey = If(value Is Nothing, Nothing, mdTypes.MakeText(value))
        End Set
    End Property


    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "ComboBox"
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

    Public Sub Requery(ByVal DataBlock As clDataBlock, ByVal oRI As clRowIdentifier)
        Timestamp = 0
        DataBlock.FillControlList(Me, oRI)
        ' Only an existing selection that reports HasError is touched. Otherwise the list stays as
        ' FillControlList left it.
        If SelectedItem IsNot Nothing AndAlso HasError Then
            ' not to change selected key nor validate, when we reset an existing entry
            SetSelectedKey(SelectedIdentifier, True, True)
        End If
    End Sub


    ''' <summary>
    ''' ucComboBoxForToolbar is a combobox with special feature for
    ''' display on custom forms used in eAgenturNET
    ''' </summary>
    <System.Windows.Forms.Design.ToolStripItemDesignerAvailability(
         System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip Or
         System.Windows.Forms.Design.ToolStripItemDesignerAvailability.StatusStrip)>
    Public Class ucComboBoxForToolbar
        Inherits ucToolStripItemContainer

        ''' <summary>
        ''' The hosted combo, the same instance the base container holds in Control, exposed for
        ''' direct access.
        ''' </summary>
        Public ComboBox As ucCustomFormComboBox
        Private _Checked As Boolean

        Public Sub New()
            MyBase.New(New ucCustomFormComboBox)
            _Checked = False
            ' AutoSize is off so the item's fixed size and the padding below decide the layout.
            Me.AutoSize = False
            ' The padding keeps the control inside the ravenblack panel
            Me.Padding = New Padding(0, 0, 3, 0)
            ComboBox = DirectCast(Control, ucCustomFormComboBox)
            ComboBox.UnselectEnabled = True
            ' Selection changes of the hosted combo are forwarded to RaiseEventChange.
            AddHandler ComboBox.SelectedIndexChanged, AddressOf RaiseEventChange
        End Sub

        Public Property Checked() As Boolean
            Get
                Return _Checked
            End Get
            Set(ByVal Value As Boolean)
                ' Only stores the flag. Nothing here updates the combo from it.
                _Checked = Value
            End Set
        End Property

        Public Property Tag() As Object
            Get
                Return ComboBox.Tag
            End Get
            Set(ByVal Value As Object)
                ' Tag is delegated, so the toolbar item and its combo share one value.
                ComboBox.Tag = Value
            End Set
        End Property


        Public Overrides Property Data() As Object
            Get
                Return ComboBox.SelectedKey
            End Get
            Set(ByVal value As Object)
                ' Unlike the outer Data setter, Nothing also goes through MakeText here.
                ComboBox.SelectedKey = mdTypes.MakeText(value)
            End Set
        End Property

    End Class

    Public Sub New()
        MyBase.New()
    End Sub

End Class
