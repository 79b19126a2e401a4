' Shows a panel of selectable values as a custom form control. Its Data switches between an
' integer of selected bits when BitFieldMode is on and the SelectedValues text otherwise. Requery
' fills the list from a data block for one row. The constructor and mouse handlers apply the
' current theme's styles and hover behaviour unless the system theme is active.
Imports System.ComponentModel
Imports System.Windows.Forms

Public Class ucCustomFormMultiValueBox
    Implements ICustomFormControl


    Public ToolTipText As String


#Region "ICustomFormControl Interface"
    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Shadows Property Data As Object Implements ICustomFormControl.Data
        Get
            Dim iCount = flowPanel.Controls.Count
            ' BitFieldMode is checked on every access, so changing it also changes which of the
            ' two values Data returns and accepts.
            If BitFieldMode Then Return SelectedBits Else Return SelectedValues
        End Get
        Set(value As Object)
            If BitFieldMode Then
                ' In bit mode the incoming value goes through MakeInt; otherwise it goes through
                ' MakeText.
                SelectedBits = MakeInt(value)
            Else
                SelectedValues = MakeText(value)
            End If
        End Set
    End Property
    Public Shadows ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property
    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "MultiValueBox"
        End Get
    End Property


    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub

    Public Overloads Sub Requery(DataBlock As clDataBlock, oRI As clRowIdentifier)
        ' The data block fills the list itself, given this control and the row identifier.
        DataBlock.FillControlList(Me, oRI)
    End Sub
#End Region


    Private moExtension As clCustomFormControlExtension

    Public Sub New()
        moExtension = New clCustomFormControlExtension(Me)
        ' Transparent backgrounds are enabled first. Theme styles are added after this only when
        ' neither the system theme nor performance mode is active.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If Not clTheme.IsSystemTheme AndAlso Not clMimevel2023Theme.PerformanceMode Then SetStyle(clTheme.Current.GetControlStyles(Me), True)

    End Sub

    Private Sub ucCustomFormTextBox_MouseEnter(sender As Object, e As EventArgs) Handles MyBase.MouseEnter
        ' Hover effects are left to the theme and skipped under the system theme.
        If Not clTheme.IsSystemTheme Then clTheme.Current.OnMouseEnter(Me)
    End Sub

    Private Sub ucCustomFormTextBox_MouseLeave(sender As Object, e As EventArgs) Handles MyBase.MouseLeave
        If Not clTheme.IsSystemTheme Then clTheme.Current.OnMouseLeave(Me)
    End Sub

End Class
