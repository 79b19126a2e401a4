' Base class for windows shown as tabs of a data pane; BringToFront asks the pane to show the tab.
' Fill remembers the row identifier, adds description-and-list loading when the owner changes,
' runs InitializeControls, and fills all child controls with redraw switched off.
' InitializeControls is empty here and is overridden for deferred loading. Ctrl+S is turned into a
' deferred explorer save. Save, EnterPane and LeavePane are empty hooks.
Imports System.Windows.Forms

Public Class frmDataPaneForm
  Inherits frmManagedForm

  Protected mctrDataExplorer As ucDataExplorer
  Private moFillBase As clRowIdentifier
  Public ParentTab As ucDataPane.ucDataPaneTab
  Public Filled As Boolean = False
  Public EnableLazyFill As Boolean = True
  Private _Maximize As Boolean = True
  Private mbReadOnly As Boolean = False
  ''' <summary>
  ''' Protected so subclasses can fix the read-only state at construction; frmMasterDetail's setter
  ''' ignores changes once it is true.
  ''' </summary>
  Protected mbInitializedReadOnly As Boolean = False
  Public DataPane As ucDataPane


  Public Property Maximize() As Boolean
    Get
      Return _Maximize
    End Get
    Set(value As Boolean)
      _Maximize = value
    End Set
  End Property

  Protected Sub New()
  End Sub
  Protected Sub New(ctrDataExplorer As ucDataExplorer)
    MyBase.New(ctrDataExplorer.DataBlock, False)
    mctrDataExplorer = ctrDataExplorer
    FormBorderStyle = FormBorderStyle.None
  End Sub
  Public ReadOnly Property FillBase() As clRowIdentifier
    Get
      Return moFillBase
    End Get
  End Property

  Public Property InitializedReadOnly As Boolean
    Get
      Return mbInitializedReadOnly
    End Get
    Friend Set(value As Boolean)
      mbInitializedReadOnly = value
    End Set
  End Property

  Public Overridable Property [ReadOnly] As Boolean
    Get
      Return mbReadOnly
    End Get
    Set(value As Boolean)
      mbReadOnly = value
      ' Only controls present now are updated; controls added later need their own call.
      ucManagedControl.SetReadOnlyInCollection(mbReadOnly, Controls)
    End Set
  End Property

  Public Overloads Sub BringToFront()
    DataPane.ShowTab(Me)
  End Sub

  Public Overrides Sub Fill(nMode As clDataBlock.enFillMode, oIdentifier As clRowIdentifier)
    ' Applies on the first Fill or an owner change. Example: owners A, A, B leave the caller's
    ' mode unchanged on the second call and add enFillDescAndLists on the third.
    If moFillBase Is Nothing OrElse oIdentifier.Owner <> moFillBase.Owner Then
      nMode = clDataBlock.enFillMode.enFillDescAndLists Or nMode
    End If

    moFillBase = oIdentifier
    mdTools.SetRedrawEnabled(Me, False)

    ' Runs before every fill, so overrides must tolerate repeated calls.
    InitializeControls()

    Me.DataBlock.FillControls(Controls, nMode, oIdentifier)

    ' Redraw was off during filling, so all children are invalidated afterwards.
    mdTools.SetRedrawEnabled(Me, True)
    Me.Invalidate(True)
  End Sub

  Public Overrides Sub Save(Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
  End Sub
  Private Sub frmDataPaneForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    If e.Control AndAlso e.KeyCode = Keys.S Then
      e.Handled = True
      ' BeginInvoke runs the save after the key event has been handled.
      Me.mctrDataExplorer.BeginInvoke(New Action(Sub() mctrDataExplorer.Save(True)))
    End If
  End Sub
  Public Overridable Sub EnterPane()

  End Sub
  Public Overridable Sub LeavePane()

  End Sub
  Friend Overridable Sub InitializeControls()

  End Sub
End Class
