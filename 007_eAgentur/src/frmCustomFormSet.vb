''' <summary>
''' Hosts a custom-form set control, which is created in the constructor. On Fill, when the row's
''' owner differs from the last one seen, it picks the form to show from that owner's clFonds record
''' and points that form back to this window. Every Fill with an identifier then fills the controls.
''' Save notifies only the form currently shown.
''' </summary>
Public Class frmCustomFormSet
  Inherits frmDataPaneForm

  Private mstrCustomForm As String = ""
  Public Sub New(ctrDataExplorer As ucDataExplorer, strCaption As String, strCustomForm As String)
    MyBase.New(ctrDataExplorer)
    SuspendLayout()
    Text = strCaption
    Me.Name = TypeName(Me)
    Initialized = True
    mstrCustomForm = strCustomForm
    ucCustomFormSet = New ucCustomFormSet(DataBlock)
    ucCustomFormSet.LoadAsSubControl(Me, False)
    ResumeLayout()
    RegisterEvents(ucCustomFormSet)
  End Sub


  Public WithEvents ucCustomFormSet As ucCustomFormSet

  Private Sub ctrCustomForm_Resize(Sender As Object, e As EventArgs) Handles ucCustomFormSet.Resize
    Size = CType(Sender, Control).Size
    MinimumSize = Size
  End Sub

  Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    ucCustomFormSet.GetCurrentCustomForm().NotifySave()
  End Sub

  ''' <summary>
  ''' Owner from the previous Fill. An identical owner skips reselecting the form, and an empty
  ''' owner never differs from the initial value.
  ''' </summary>
  Dim mstrLastOwner As String = ""
  Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
    ' A Nothing identifier makes Fill do nothing at all.
    If oIdentifier IsNot Nothing Then
      If mstrLastOwner <> oIdentifier.Owner Then
        Dim oFonds As clFonds = New clFonds(Me.DataBlock, oIdentifier.Owner)
        mstrLastOwner = oIdentifier.Owner
        ' MainForm is set before CurrentForm, and the owner's special form becomes the current
        ' one.
        ucCustomFormSet.MainForm = mstrCustomForm
        ucCustomFormSet.CurrentForm = mdTypes.MakeText(oFonds.SpecialFormName)
        ucCustomFormSet.GetCurrentCustomForm.ParentControl = Me
      End If
      Me.DataBlock.FillControls(Controls, nMode, oIdentifier)
    End If
  End Sub

  Friend ReadOnly Property CustomForm As String
    Get
      Return mstrCustomForm
    End Get
  End Property
End Class
