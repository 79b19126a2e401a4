''' <summary>
''' Hosts one ucWebform, created by the factory from the named custom form, follows its size and
''' forwards Save to it as a notification.
''' </summary>
Public Class frmWebForm
  Inherits frmDataPaneForm
  Public Sub New(ctrDataExplorer As ucDataExplorer, strCaption As String, strCustomForm As String)
    MyBase.New(ctrDataExplorer)
    SuspendLayout()
    Text = strCaption
    Me.Name = TypeName(Me)
    Initialized = True
    ctrCustomForm = CType(ucWebform.Factory(DataBlock, strCustomForm), ucWebform)
    mdForm.LoadSubControlToControl(ctrCustomForm, Me, True)
    ResumeLayout()
    RegisterEvents(ctrCustomForm)
  End Sub

  Public WithEvents ctrCustomForm As ucWebform

  Private Sub ctrCustomForm_Resize(Sender As Object, e As EventArgs) Handles ctrCustomForm.Resize
    ' The minimum is reset to each new size, so the window cannot shrink below the web form's
    ' latest size.
    Size = CType(Sender, Control).Size
    MinimumSize = Size
  End Sub
  Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    ctrCustomForm.NotifySave()
  End Sub
End Class
