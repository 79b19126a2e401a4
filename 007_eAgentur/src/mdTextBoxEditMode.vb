' Paints a TextBoxBase windowlessly into the graphics of its windowed ancestor and switches it to
' its real window for editing, plus tab navigation that wakes windowless controls before focusing
' them. WindowlessTextBoxBehaviourManager builds on the activatable manager: a lost focus sets
' ShowRealTextBoxControl back to False, and a switch to multiline forces edit mode.
' WindowlessPaint works out the background, input and text rectangles and calls
' PrepareWindowlessCoordinateSpace, which translates, clips and records the occupied area. It then
' draws the border or background, runs the caller's paint callback, and draws the text through a
' ScriptRendererImpl. clWindowlessFocusHelper walks the tab order on its own, because a windowless
' control has to get its real window from ActivateEditMode before Focus can land on it.
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles

Friend Class WindowlessTextBoxBehaviourManager
  Inherits WindowlessActivatableControlManager

  Private ownerTextBox As TextBoxBase

  ''' <summary>
  ''' One renderer is kept for the life of the manager and reused on every paint; each paint scopes
  ''' it with Init inside a Using block.
  ''' </summary>
  Private scriptRenderer As ScriptRendererImpl = New ScriptRendererImpl

  Public Sub New(ctl As TextBoxBase)
    MyBase.New(ctl)
    ownerTextBox = ctl
    ' Leaving the control clears ShowRealTextBoxControl, and the base setter hides the real box
    ' again only when the owner reports CanCreateWindowless.
    AddHandler owner.LostFocus, AddressOf OnLostFocus

    ' Only TextBox raises MultilineChanged, so other TextBoxBase kinds never reach
    ' OnMultilineChanged.
    If TypeOf ownerTextBox Is TextBox Then
      AddHandler DirectCast(owner, TextBox).MultilineChanged,
        Sub(sender As Object, e As EventArgs)
          OnMultilineChanged(CType(owner, TextBox), e)
        End Sub
    End If
  End Sub

  Protected Sub OnMultilineChanged(sender As TextBox, e As EventArgs)
    ' A visible box that was created windowless and becomes multiline is switched to its real
    ' window. ActivateEditMode still does nothing while ExpectedIsVisibleState is False.
    If sender.Multiline AndAlso Me.IsWindowLessCreated AndAlso owner.Visible Then
      ActivateEditMode()
      Me.mbIsWindowLessCreated = True
    End If
  End Sub

  Protected Friend Sub OnLostFocus(sender As Object, e As EventArgs)
    ShowRealTextBoxControl = False
  End Sub


  Public Sub WindowlessPaint(gfx As Drawing.Graphics, Text As String, offset As Point, AdditionalPaintCallback As AdditionalPaintCallbackHandlers)
    ' The working size leaves 4 pixels for a 2-pixel border on each side: a 100x20 box gives
    ' 96x16.
    Dim rcScaledControlSize As New Rectangle(0, 0, ownerTextBox.Width - 4, ownerTextBox.Height - 4)
    Dim rcBackground As Rectangle = rcScaledControlSize
    Dim rcInputArea As Rectangle = rcScaledControlSize
    Dim rcOffsetted As Rectangle = rcScaledControlSize

    ' Under the system theme the background gets its 4 pixels back and covers the whole 100x20.
    ' With no border, the text rectangle grows 2 pixels outward on each side, so an offset of
    ' (2,2) gives (0,0,100,20), while the input area stays at the offset 96x16. With Fixed3D, only
    ' the text moves by (1,1).
    If clTheme.IsSystemTheme Then
      rcBackground.Width += 4
      rcBackground.Height += 4

      rcOffsetted.Offset(offset)
      rcInputArea = rcOffsetted
      If ownerTextBox.BorderStyle = BorderStyle.None Then
        rcOffsetted.X -= 2
        rcOffsetted.Y -= 2
        rcOffsetted.Width += 4
        rcOffsetted.Height += 4
      ElseIf ownerTextBox.BorderStyle = BorderStyle.Fixed3D Then
        rcInputArea = rcOffsetted
        rcOffsetted.Offset(1, 1)
      End If
    Else
      ' Other themes take the border widths from the theme. With no border, the text rectangle is
      ' widened by those margins before the caller's offset is applied.
      Dim scaledBorderMargins As Padding = clTheme.Current.GetNcAreaBorderSizes(ownerTextBox)
      rcBackground.Width += scaledBorderMargins.Horizontal
      rcBackground.Height += scaledBorderMargins.Vertical

      If ownerTextBox.BorderStyle = BorderStyle.None Then
        rcOffsetted.X -= scaledBorderMargins.Left
        rcOffsetted.Y -= scaledBorderMargins.Top
        rcOffsetted.Width += scaledBorderMargins.Horizontal
        rcOffsetted.Height += scaledBorderMargins.Vertical
      End If
      rcOffsetted.Offset(offset)
      rcInputArea = rcOffsetted

    End If


    ' The returned object restores the saved graphics state when the Using block ends, so the
    ' translation and clip by rcBackground apply only to this paint.
    Using PrepareWindowlessCoordinateSpace(gfx, rcBackground)
      ' With BorderStyle.None nothing is filled and the callback is not run, so only the text is
      ' drawn over what the parent has already painted.
      If ownerTextBox.BorderStyle <> System.Windows.Forms.BorderStyle.None Then
        If clTheme.IsSystemTheme Then
          ' The graphics is already translated to the control's origin, so the border uses plain
          ' control-local bounds.
          Dim rect As Rectangle = Rectangle.FromLTRB(0, 0, ownerTextBox.Width, ownerTextBox.Height)
          If ownerTextBox.BorderStyle = BorderStyle.Fixed3D Then
            If VisualStyleRenderer.IsSupported Then
              Dim excBase As VisualStyleRenderer = GetVisualStyle(VisualStyleElement.TextBox.TextEdit.Normal, ownerTextBox.ReadOnly, ownerTextBox.Enabled, False)
              ' A read-only box is filled with its BackColor instead of the themed edit
              ' background, then gets the same sunken edge.
              If Not ownerTextBox.ReadOnly Then
                excBase.DrawBackground(gfx, rcInputArea)
              Else
                Using sb As New SolidBrush(ownerTextBox.BackColor)
                  gfx.FillRectangle(sb, rcInputArea)
                End Using
              End If
              excBase.DrawEdge(gfx, rect, Edges.Left Or Edges.Right Or Edges.Top Or Edges.Bottom, EdgeStyle.Sunken, EdgeEffects.None)
            Else
              ControlPaint.DrawBorder(gfx, rect, SystemColors.WindowFrame, ButtonBorderStyle.Inset)
            End If
          Else
            ControlPaint.DrawBorder(gfx, rect, SystemColors.WindowFrame, ButtonBorderStyle.Solid)
          End If
        Else
          ' Under a custom theme this branch only fills the input area; no border is drawn here.
          Using br As SolidBrush = New SolidBrush(ownerTextBox.BackColor)
            gfx.FillRectangle(br, rcInputArea)
          End Using
        End If

        ' The callback receives the text rectangle ByRef, so any change it makes also moves the
        ' text drawn below.
        AdditionalPaintCallback(gfx, rcOffsetted)
      End If

      If Not String.IsNullOrEmpty(Text) Then

        ' The graphics already carries ClientToWindowedFormOffset through its transform, and the
        ' rectangle handed to the renderer is shifted by it once more.
        rcOffsetted.Offset(Me.ClientToWindowedFormOffset) 'needed for getting the correct line segments


        Dim textColor As Color
        If ownerTextBox.Enabled Then
          textColor = ownerTextBox.ForeColor
        Else
          textColor = SystemColors.GrayText
        End If

        Using scriptRenderer.Init(gfx, ownerTextBox.Font, textColor, Color.Transparent)
          ' Nothing is the zero value of HorizontalAlignment, which is Left, so TextBoxBase types
          ' other than TextBox are drawn left-aligned.
          Dim ha As HorizontalAlignment = Nothing
          If TypeOf owner Is System.Windows.Forms.TextBox Then
            Dim tb As System.Windows.Forms.TextBox = DirectCast(owner, System.Windows.Forms.TextBox)
            ha = tb.TextAlign
          End If
          If ownerTextBox.Multiline Then
            scriptRenderer.DrawEditControlText(Text, rcOffsetted, True, ha)
          Else
            ' Example: a 120-wide text rectangle and a first child control 20 wide leave 100 for
            ' the text.
            If TypeOf ownerTextBox Is ucCustomFormDateField AndAlso Not clTheme.IsSystemTheme Then
              'in guidef time field the left part will be reduced by the hour with for standard size font (8.25) to avoid overlaps with the month value
              Dim utf As ucCustomFormDateField = DirectCast(ownerTextBox, ucCustomFormDateField)
              rcOffsetted.Width -= utf.Controls(0).Width
            End If
            scriptRenderer.DrawEditControlText(Text, rcOffsetted, ownerTextBox.Multiline, ha)
          End If
        End Using
      End If
    End Using
  End Sub

  ''' <summary>
  ''' The rectangle is ByRef so a callback can shrink or move the area used for the text.
  ''' </summary>
  Public Delegate Sub AdditionalPaintCallbackHandlers(gfx As Drawing.Graphics, ByRef rect As Drawing.Rectangle)

  Friend Sub Dispose()
  End Sub
End Class

Public Class clWindowlessFocusHelper
  ''' <summary>
  ''' Edit mode is activated before Focus, so a windowless target already has its real control when
  ''' it receives focus. Returns False only when no selectable control is found.
  ''' </summary>
  Public Shared Function SelectNextControlImpl(owner As Control, ctl As Control, forward As Boolean, tabStopOnly As Boolean, nested As Boolean, wrap As Boolean) As Boolean
    Dim nextControlImpl As Control = clWindowlessFocusHelper.GetNextSelectableControl(owner, ctl, forward, tabStopOnly, nested, wrap)
    Dim windowlessCtl As IUcCustomFormWindowlessControl = TryCast(nextControlImpl, IUcCustomFormWindowlessControl)
    If windowlessCtl IsNot Nothing Then
      windowlessCtl.ActivateEditMode()
    End If
    If nextControlImpl Is Nothing Then Return False
    nextControlImpl.Focus()
    Return True
  End Function

  Private Shared Sub SelectActiveControl(ctl As Control, directed As Boolean, forward As Boolean)
    Dim container As IContainerControl = ctl.GetContainerControl()
    If container Is Nothing Then Return
    container.ActiveControl = ctl
  End Sub

  Private Shared Function GetNextSelectableControl(containerCtl As Control, ctl As Control, forward As Boolean, tabStopOnly As Boolean, nested As Boolean, wrap As Boolean) As Control
    ' A start control outside the container, or one that is not a direct child when nested is
    ' False, is treated as Nothing, so the walk begins at the container's first control.
    If Not containerCtl.Contains(ctl) OrElse Not nested AndAlso ctl.Parent IsNot containerCtl Then ctl = Nothing
    Dim flag As Boolean = False
    Dim control1 As Control = ctl
    While True
      ' When wrap is True, the first Nothing sets flag and the loop goes on. GetNextControlImpl
      ' then starts again from the container's first control, and a second Nothing ends the search
      ' with Nothing.
      ctl = GetNextControlImpl(containerCtl, ctl, forward)
      If ctl Is Nothing Then
        If Not wrap Then
          Exit While
        End If
        If flag Then Return Nothing
        flag = True
      ElseIf ucCustomFormWindowlessControlBase.GetCanSelect(ctl) AndAlso (Not tabStopOnly OrElse ucCustomFormWindowlessControlBase.GetTabStop(ctl)) AndAlso (nested OrElse ctl.Parent Is containerCtl) Then
        If TypeOf ctl.Parent Is ToolStrip Then
          Continue While
        Else
          Return ctl
        End If
      End If
      ' Coming back to the control the walk started from ends the search, so a full cycle without
      ' a match returns Nothing.
      If ctl IsNot control1 Then Continue While
      Exit While
    End While
    Return Nothing
  End Function
  Private Shared Function IsFocusManagingContainerControl(ctl As Control) As Boolean
    Return TypeOf ctl Is IContainerControl
  End Function
  Private Shared Function GetNextControlImpl(containerCtl As Control, ctl As Control, forward As Boolean) As Control
    Try
      'get the next/prev control that Is not a container control in ctl's tab order within this container
      If Not containerCtl.Contains(ctl) Then ctl = containerCtl
      Dim num1 As Integer
      Dim control1 As Control
      If forward Then
        Dim controlCollection = ctl.Controls
        ' Forward moves first into the children of ctl, unless ctl is an IContainerControl other
        ' than the search container.
        If controlCollection IsNot Nothing AndAlso controlCollection.Count > 0 AndAlso (ctl Is containerCtl OrElse Not IsFocusManagingContainerControl(ctl)) Then
          Dim firstChildControl As Control = GetFirstChildControlInTabOrder(ctl, True)
          If firstChildControl IsNot Nothing Then
            Return firstChildControl
          End If
        End If
        Do While ctl IsNot containerCtl
          Dim tabIndex1 As Integer = ctl.TabIndex
          Dim flag As Boolean = False
          Dim nextControlImplObj As Control = Nothing
          Dim parent As Control = ctl.Parent
          Dim collectionToLoopOver As Control.ControlCollection = parent.Controls
          Dim controlsToLoopOver As Integer = 0
          If collectionToLoopOver IsNot Nothing Then controlsToLoopOver = collectionToLoopOver.Count
          For index As Integer = 0 To controlsToLoopOver - 1
            If collectionToLoopOver(index) IsNot ctl Then
              ' Picks the sibling with the smallest TabIndex not below the current one. An equal
              ' TabIndex counts only for siblings after ctl in collection order, because flag is
              ' set when ctl is passed. Example: A(0), B(1), C(1), D(2) with ctl = B gives C; with
              ' ctl = C it gives D.
              If collectionToLoopOver(index).TabIndex >= tabIndex1 AndAlso (nextControlImplObj Is Nothing OrElse nextControlImplObj.TabIndex > collectionToLoopOver(index).TabIndex) AndAlso (collectionToLoopOver(index).TabIndex <> tabIndex1 OrElse flag) Then
                nextControlImplObj = collectionToLoopOver(index)
              End If
            Else
              flag = True
            End If
          Next
          If nextControlImplObj IsNot Nothing Then Return nextControlImplObj
          ' When no sibling follows, the search moves up one level and repeats, until it reaches
          ' the container and returns Nothing.
          ctl = ctl.Parent
        Loop
      ElseIf ctl IsNot containerCtl Then
        num1 = ctl.TabIndex
        Dim flag As Boolean = False
        Dim controlImpl As Control = Nothing
        control1 = ctl.Parent
        If control1 Is Nothing Then
          Throw New InvalidOperationException(String.Format("ParentPropertyNotSetInGetNextControl Parent={0} Ctl={1}", "Parent", ctl))
        End If
        Dim controlCollection = control1.Controls
        If controlCollection Is Nothing Then
          Throw New InvalidOperationException(String.Format("ControlsPropertyNotSetInGetNextControl Parent={0} Ctl={1}", "Controls", control1))
        End If
        Dim count As Integer = controlCollection.Count
        If count = 0 Then
          Throw New InvalidOperationException(String.Format("ControlsCollectionShouldNotBeEmptyInGetNextControl Parent={0} Ctl={1}", "Controls", control1))
        End If
        ' Backward picks the sibling with the largest TabIndex not above the current one. When
        ' there is none, it returns the parent, or Nothing when the parent is the container.
        For index As Integer = count - 1 To 0 Step -1
          Dim control2 As Control = controlCollection(index)

          If control2 IsNot ctl Then
            If control2.TabIndex <= num1 Then
              If controlImpl Is Nothing OrElse controlImpl.TabIndex < control2.TabIndex Then
                If control2.TabIndex <> num1 OrElse flag Then
                  controlImpl = control2
                End If
              End If
            Else
              flag = True
            End If
          End If
        Next
        If controlImpl IsNot Nothing Then
          ctl = controlImpl
        ElseIf control1 Is containerCtl Then
          Return Nothing
        Else
          Return control1
        End If
      End If
      If ctl Is containerCtl Then
        Return Nothing
      Else
        Return ctl
      End If
    Catch ex As Exception
      ' Any failure, including the InvalidOperationExceptions thrown above, is logged and reported
      ' as Nothing, which callers treat as the end of the tab order.
      LogException("ucCustomForm.GetNextControl (ProcessTab)", ex)
      Return Nothing
    End Try
  End Function


  ''' <summary>
  ''' Forward returns the lowest TabIndex, and ties go to the earliest control in the collection.
  ''' Backward scans from the end and returns the highest, with ties going to the last one. No child
  ''' controls gives Nothing.
  ''' </summary>
  Public Shared Function GetFirstChildControlInTabOrder(ctl As Control, forward As Boolean) As Control
    Dim coll = ctl.Controls
    If coll Is Nothing Then Return Nothing
    Dim retValue As Control = Nothing
    If forward Then
      For ctlIndex As Integer = 0 To coll.Count - 1
        If retValue Is Nothing OrElse retValue.TabIndex > coll(ctlIndex).TabIndex Then
          retValue = coll(ctlIndex)
        End If
      Next
    Else
      For ctlIndex As Integer = coll.Count - 1 To 0 Step -1
        If retValue Is Nothing OrElse retValue.TabIndex < coll(ctlIndex).TabIndex Then
          retValue = coll(ctlIndex)
        End If
      Next
    End If

    Return retValue
  End Function

End Class
