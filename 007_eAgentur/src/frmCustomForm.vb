''' <summary>
''' Hosts one custom-form control in a data-pane window. The control is built in the constructor, or
''' later when lazy loading is on; in that case it is built when the inherited Fill calls
''' InitializeControls. ConstantValues is stored locally until the control exists and is then handed
''' to it. The window follows the control's size. The control's design size becomes a minimum that
''' is set only once. Save only notifies the control.
''' </summary>
Public Class frmCustomForm
  Inherits frmDataPaneForm

  Private mstrCustomForm As String
  Private mstrConstantValues As String
  Public Sub New(ctrDataExplorer As ucDataExplorer, strCaption As String, strCustomForm As String, bEnableLazyLoad As Boolean)
    MyBase.New(ctrDataExplorer)
    ' This is paired with the ResumeLayout in InitializeControls, so with lazy loading, layout
    ' stays suspended until the first initialization.
    SuspendLayout()
    Text = strCaption
    Me.Name = TypeName(Me)
    Initialized = True
    mstrCustomForm = strCustomForm
    If Not bEnableLazyLoad Then Call InitializeControls()
  End Sub

  Public WithEvents CustomForm As ucCustomForm
  Public Property ConstantValues As String
    Get
      ' Once the control exists, its value wins; before that, the stored copy is returned.
      Return If(CustomForm?.ConstantValues, mstrConstantValues)
    End Get
    Set(value As String)
      mstrConstantValues = value
      If CustomForm IsNot Nothing Then CustomForm.ConstantValues = value
    End Set
  End Property

#Region "Manage size and location of window (including limitations)"
  Public Overrides Property MinimumSize As Size
    Get
      Return MyBase.MinimumSize
    End Get
    Set(value As Size)
      ' Only accepted while the minimum is still 0x0. Example: a first value of 400x300 sticks,
      ' and a later resize to 500x350 leaves the minimum at 400x300.
      If MyBase.MinimumSize.Equals(New Size(0, 0)) Then
        MyBase.MinimumSize = value
      End If
    End Set
  End Property

  Private Sub ctrCustomForm_Resize(Sender As Object, e As EventArgs) Handles CustomForm.Resize
    Size = CType(Sender, Control).Size
    MinimumSize = Size
  End Sub
  Protected Overrides Sub OnLocationChanged(e As EventArgs)
    MyBase.OnLocationChanged(e)
  End Sub
#End Region

  Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    ' Before lazy initialization the control is Nothing, so saving does nothing.
    CustomForm?.NotifySave()
  End Sub

  Friend Overrides Sub InitializeControls()
    ' This guard keeps repeated Fill calls from building the control again.
    If CustomForm Is Nothing Then
      CustomForm = ucCustomForm.Factory(Me.DataBlock, mstrCustomForm)
      CustomForm.Dock = DockStyle.Fill
      CustomForm.LoadAsSubControl(Me, False)
      ' This is the first assignment, so it becomes the lasting minimum.
      MinimumSize = CustomForm.NeededDesignSize
      ResumeLayout()
      RegisterEvents(CustomForm)
      ' Passes on a value that was set before the control existed.
      CustomForm.ConstantValues = mstrConstantValues
      ' The ReadOnly setter only reached controls that existed at that time, so the current state
      ' is applied to the new ones here.
      ucManagedControl.SetReadOnlyInCollection([ReadOnly], Controls)
    End If
  End Sub
  Protected Overrides Sub CreateHandle()
    MyBase.CreateHandle()
  End Sub
  Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
    mctrDataExplorer = Nothing

    MyBase.Dispose(Disposing)
  End Sub
End Class
