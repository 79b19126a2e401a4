''' <summary>
''' Sets up action buttons from process actions: each button gets its action, label, icon and a
''' tooltip built from the action's type. Report actions list every report they print, and button or
''' script actions name the process step they lead to, unless they have no target or the target is a
''' terminate step. ucActionRadioButton is a RadioButton that implements IActionButton: it pads its
''' label, shows the image before the text, and uses the theme's painting unless the system theme is
''' active.
''' </summary>
Public Class ucActionButtons
  ''' <summary>
  ''' o must also be a Control, because the tooltip is set through DirectCast. Immediate actions
  ''' return after the action and label are set, without an icon or tooltip.
  ''' </summary>
  Public Shared Sub AddActionButton(DataBlock As clDataBlock, oPA As clProcessAction, o As IActionButton, ToolTip As System.Windows.Forms.ToolTip)
    o.Action = oPA
    o.Text = Coalesce(oPA.Value, "<kein Name>")
    Dim veri As String = ""
    Select Case oPA.ActionType
      Case eAgentur.clProcessAction.enActionType.report
        o.Image = mimevel.res.Instances.Image("print_16")
        Dim iCount As Integer = 0
        If oPA.IsPrintImmediately Then
          mdLogger.LogError("ucActionButtons.AddActionButton", "Eigentlich sollten der Bericht mit dem Flag immediate bereits gedruckt sein", Nothing)
        End If
        ' Each print parameter with a non-empty report key adds a line with its running number,
        ' the report name looked up in the data block, and the key. A special printer and the
        ' archive flag are appended when present.
        For Each pp As clProcessAction.clPrintParameter In oPA.ParseActionParameterPrint(Nothing, False, False)
          If Not String.IsNullOrEmpty(pp.ReportID.Key) Then
            iCount += 1
            veri = veri & vbNewLine & "Bericht " & iCount.ToString & ": " & mdTypes.MakeText(DataBlock.GetDom("90001", enDOMFunction.DOMFirst, pp.ReportID, False)) & "/" & pp.ReportID.Key
            If Not String.IsNullOrEmpty(pp.Output) Then veri = veri & "; spezieller Drucker: " & pp.Output
            If pp.Archive Then veri = veri & "; Archivieren: ein"
          End If
        Next
        ' Example: two counted reports give the plural text with count 2, followed by both report
        ' lines.
        Select Case iCount
          Case 0
            veri = _T("", Nothing)
          Case 1
            veri = _TF("Druckt den vorgegebenen Bericht {0}", veri)
          Case Else
            veri = _TF("Druckt die vorgegebenen {0} Berichte {1}", iCount.ToString, veri)
        End Select

      Case eAgentur.clProcessAction.enActionType.button
        ' A button with no target step, or with a terminate step as target, gets the ok icon. Any
        ' other target gets the arrow icon and a tooltip naming that step.
        If oPA.TargetProcessStepID Is Nothing Then
          o.Image = mimevel.res.Instances.Image("ok_16")
          veri = _T("", Nothing)
        ElseIf clProcessStep.IsTerminateStep(oPA.TargetProcessStepID, DataBlock) Then
          o.Image = mimevel.res.Instances.Image("ok_16")
          veri = _T("", Nothing)
        Else
          o.Image = mimevel.res.Instances.Image("arrow_right_16")
          Dim oPSStep As New clProcessStep(DataBlock, oPA.TargetProcessStepID)
          veri = _TF("Setzt die Wiedervorlage auf den nächsten Zustand ""{0}""", oPSStep.Name)
        End If
      Case eAgentur.clProcessAction.enActionType.script
        o.Image = mimevel.res.Instances.Image("script_16")
        veri = ""
        If String.IsNullOrEmpty(oPA.TargetProcessStepID) Then
          veri = veri & _T("", Nothing)
        ElseIf clProcessStep.IsTerminateStep(oPA.TargetProcessStepID, DataBlock) Then
          veri = veri & _T("", Nothing)
        Else
          Dim oPSStep As New clProcessStep(DataBlock, oPA.TargetProcessStepID)
          veri = veri & _TF("Führt eine festgelegte Aktion im Hintergrund aus und setzt die Wiedervorlage auf den nächsten Zustand ""{0}""", oPSStep.Name)
        End If
      Case eAgentur.clProcessAction.enActionType.immediate
        Return
    End Select
    ' The tooltip is only set when some text was built, so buttons without a description get none.
    If IsNotEmpty(veri) Then ToolTip.SetToolTip(DirectCast(o, Control), veri)
  End Sub
End Class

Public Class ucActionRadioButton
  Inherits RadioButton
  Implements IActionButton

  Public Sub New()
    MyBase.New()
    Me.AutoSize = True
    Me.Padding = New Padding(5, 3, 1, 3)
    Me.Margin = New Padding(3, 0, 3, 0)
    Me.TextImageRelation = TextImageRelation.ImageBeforeText
    MyBase.UseVisualStyleBackColor = True
  End Sub

  Public Property Action As clProcessAction Implements IActionButton.Action
  Public Overrides Property Text As String Implements IActionButton.Text
    Get
      Return MyBase.Text
    End Get
    Set(value As String)
      ' The getter returns the text with this leading space, so reading Text and setting it again
      ' adds another space.
      MyBase.Text = " " & value
    End Set
  End Property
  Public Shadows Property Image As Image Implements IActionButton.Image
    Get
      Return MyBase.Image
    End Get
    Set(value As Image)
      MyBase.Image = value
    End Set
  End Property

  Protected Overrides Sub OnPaint(pevent As System.Windows.Forms.PaintEventArgs)
    ' Only the system theme uses the standard RadioButton painting; any other theme draws the
    ' button through clTheme.Current.
    If clTheme.IsSystemTheme Then
      MyBase.OnPaint(pevent)
    Else
      clTheme.Current.PaintRadioButton(Me, pevent)
    End If
  End Sub
End Class
