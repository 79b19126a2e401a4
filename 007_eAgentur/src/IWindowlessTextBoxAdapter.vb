''' <summary>
''' Exposes a text input's enabled state, visibility and text through an interface, and the nested
''' class forwards each property get and set directly to a wrapped TextBox.
''' </summary>
Public Interface IWindowlessTextBoxAdapter

    Property Enabled As Boolean
    Property Visible As Boolean
    Property Text As String

    Class ForTextBox
        Implements IWindowlessTextBoxAdapter

        ''' <summary>
        ''' The wrapped control; every property reads and writes it directly, so no state is cached
        ''' here.
        ''' </summary>
        Private moControl As TextBox

        ''' <summary>
        ''' The argument is stored as given, so a Nothing control fails only when a property is
        ''' first used.
        ''' </summary>
        Public Sub New(oCtl As TextBox)
            moControl = oCtl
        End Sub

        Public Property Enabled As Boolean Implements IWindowlessTextBoxAdapter.Enabled
            Get
                Return moControl.Enabled
            End Get
            Set(value As Boolean)
                moControl.Enabled = value
            End Set
        End Property
        Public Property Visible As Boolean Implements IWindowlessTextBoxAdapter.Visible
            Get
                Return moControl.Visible
            End Get
            Set(value As Boolean)
                moControl.Visible = value
            End Set
        End Property
        Public Property Text As String Implements IWindowlessTextBoxAdapter.Text
            Get
                Return moControl.Text
            End Get
            Set(value As String)
                moControl.Text = value
            End Set
        End Property
    End Class

End Interface
