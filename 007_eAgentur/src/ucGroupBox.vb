' A group box that can show a header check box whose state is tied to its own enabled flag, and
' that pushes enabled and read-only changes down to its child controls. Painting uses the stock
' group box and check box renderers under the system theme and otherwise hands drawing to clTheme.
' Mouse down, up and move are forwarded to the windowless control helpers, and painting ends by
' drawing their sub-items. Holding Ctrl while moving over the box shows a field-info tooltip for
' the child under the pointer, kept in one tooltip shared by all instances.
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles

Public Class ucGroupBox
    Inherits GroupBox

    Private mbShowCheckbox As Boolean = False
    Private moTextColor As Color = SystemColors.ControlText
    Private mbEnabled As Boolean = True
    Private mbReadOnly As Boolean = False
    ''' <summary>
    ''' Control the field-info tooltip was last shown for, so moving within the same control does
    ''' not re-show it.
    ''' </summary>
    Private dtx As Control
    ''' <summary>
    ''' Shared by all instances and created lazily on the first tooltip, so one instance releasing
    ''' it also hides it for the others.
    ''' </summary>
    Private Shared moFieldInfoToolTip As ToolTip = Nothing

    ''' <summary>
    ''' Checked is another view of the shadowed Enabled, so toggling it also enables or disables
    ''' every child.
    ''' </summary>
    Public Property Checked As Boolean
        Get
            Return Enabled
        End Get
        Set(value As Boolean)
            Enabled = value
            RaiseEvent CheckedChanged(Me, Nothing)
        End Set
    End Property

    Public Event CheckedChanged As CheckedChangedEventHandler
    Public Delegate Sub CheckedChangedEventHandler(sender As ucGroupBox, e As EventArgs)

    Public Sub New()
        MyBase.New()

        ' Custom themes draw the box themselves, so double buffering and the theme's control
        ' styles are turned on only then.
        If Not clTheme.IsSystemTheme Then
            DoubleBuffered = True
            BackColor = SystemColors.Window
            SetStyle(clTheme.Current.GetControlStyles(Me), True)
        End If
    End Sub

    Protected Overrides Sub OnControlRemoved(e As ControlEventArgs)
        MyBase.OnControlRemoved(e)
        ' Repaints so the area of the removed child is cleared; False leaves the remaining
        ' children alone.
        Invalidate(False)
    End Sub

    ''' <summary>
    ''' Gets or sets a value indicating whether a check box is displayed
    '''  in the upper-left corner of the group box.
    ''' </summary>
    Public Property ShowCheckbox() As Boolean
        Get
            Return mbShowCheckbox
        End Get
        Set(ByVal value As Boolean)
            mbShowCheckbox = value
            Me.Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the label text color
    ''' </summary>
    <Category("Appearance")>
    Public Property TextColor As Color
        Get
            Return moTextColor
        End Get
        Set(value As Color)
            moTextColor = value
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Follows the WinForms ShouldSerialize pattern, so the designer writes TextColor to code only
    ''' when it differs from ControlText.
    ''' </summary>
    Public Function ShouldSerializeTextColor() As Boolean
        Return TextColor <> System.Drawing.SystemColors.ControlText
    End Function

    ''' <summary>
    ''' Gets or sets a value indicating whether the group box and all its 
    ''' child controls are enabled.
    ''' </summary>
    Public Shadows Property Enabled As Boolean
        Set(value As Boolean)
            ' This shadows the base property, so the group box's own base Enabled state is left as
            ' it is; only the stored flag and the direct children change.
            mbEnabled = value

            For Each oControl As Control In Me.Controls
                oControl.Enabled = value
            Next

            Refresh()
        End Set

        Get
            Return mbEnabled
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether the group box and all its 
    ''' child controls are read-only.
    ''' </summary>
    Public Property [Readonly] As Boolean
        ' Comment: Do not set to ReadOnly, it will mess with CanFocus.
        Get
            Return mbReadOnly
        End Get
        Set(value As Boolean)
            ' Setting False while already False does nothing, so writable children are not touched
            ' needlessly. Setting True, or clearing an earlier True, walks all direct children.
            If value OrElse mbReadOnly Then
                mbReadOnly = value
                For Each c As Control In Me.Controls
                    If TypeOf c Is TextBox Then
                        CType(c, TextBox).ReadOnly = value
                    ElseIf TypeOf c Is ucSearchBox Then
                        CType(c, ucSearchBox).ReadOnly = value
                    ElseIf TypeOf c Is ucGroupBox Then
                        CType(c, ucGroupBox).Readonly = value
                    ElseIf TypeOf c Is ucCustomFormDateField Then
                        CType(c, ucCustomFormDateField).ReadOnly = value
                    ElseIf TypeOf c Is ucCustomFormLabel Then
                    Else
                        ' Controls with no read-only mode are disabled instead, and enabled again
                        ' when read-only is cleared.
                        c.Enabled = Not value
                    End If
                Next
                Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fires checked changed event.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub OnMouseClick(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' Only clicks in the header strip, Y from 0 to 13 inclusive, toggle the check box; a click
        ' at Y=10 toggles it and one at Y=14 does not.
        If ShowCheckbox AndAlso e.Y <= 13 Then Checked = Not Checked
    End Sub

    ''' <summary>
    ''' Fires checked changed event.
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If ShowCheckbox AndAlso e.Y <= 13 Then Checked = Not Checked
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' clTheme decides per message whether the base handler must run before the theme's own
        ' handling.
        If clTheme.MustCallWndProcFirst(m) Then
            MyBase.WndProc(m)
        End If

        ' Retrieving the form, though unused here, fixes
        ' the scrollbar cursor in the TextBox origamibug.
        FindForm()

        ' DoNotCallParentClass as we already hvae implemented
        ' NCPAINT and all other messages if needed
        If Not clTheme.HandleWndProc(Me, m) Then
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' The check box state follows Enabled, checked when enabled and unchecked when disabled,
        ' and stays Nothing when no check box is shown.
        Dim oCheckboxState As CheckBoxState? = Nothing
        Dim oGroupboxState As GroupBoxState

        If Me.Enabled Then
            oGroupboxState = GroupBoxState.Normal
            If Me.ShowCheckbox Then
                oCheckboxState = CheckBoxState.CheckedNormal
            End If
        Else
            oGroupboxState = GroupBoxState.Disabled
            If Me.ShowCheckbox Then
                oCheckboxState = CheckBoxState.UncheckedNormal
            End If
        End If

        If clTheme.IsSystemTheme Then

            Dim sText As String = Me.Text

            If Me.ShowCheckbox Then
                ' Three leading spaces push the caption right so it does not overlap the check box
                ' drawn at (2, 0).
                sText = "   " & sText
            End If

            ' A transparent BackColor is painted as SystemColors.Control, so the box always has a
            ' solid fill under its frame.
            Using oBrush As SolidBrush = New System.Drawing.SolidBrush(If(Me.BackColor = Color.Transparent, System.Drawing.SystemColors.Control, Me.BackColor))
                e.Graphics.FillRectangle(oBrush, Me.ClientRectangle)
            End Using

            GroupBoxRenderer.DrawGroupBox(e.Graphics, Me.ClientRectangle, sText, Me.Font, TextColor, oGroupboxState)

            If Me.ShowCheckbox Then
                CheckBoxRenderer.DrawCheckBox(e.Graphics, New Point(2, 0), oCheckboxState.Value)
            End If

        Else
            DrawThemedGroupbox(e.Graphics, False)
        End If

        ' Windowless sub-items are drawn last so they appear on top of the frame and caption.
        ucCustomFormWindowlessControlBase.PaintSubItems(Me, e)
    End Sub

    Private Sub DrawThemedGroupbox(graphics As Graphics, bNcPaint As Boolean)

        Dim oCheckboxState As CheckBoxState? = Nothing
        Dim oGroupboxState As GroupBoxState

        If Me.Enabled Then
            oGroupboxState = GroupBoxState.Normal
            If Me.ShowCheckbox Then
                oCheckboxState = CheckBoxState.CheckedNormal
            End If
        Else
            oGroupboxState = GroupBoxState.Disabled
            If Me.ShowCheckbox Then
                oCheckboxState = CheckBoxState.UncheckedNormal
            End If
        End If

        ' The same state values the system path uses are passed to the theme, together with
        ' DesignMode.
        clTheme.Current.DrawGroupBox(graphics, Me, Me.ClientRectangle, oGroupboxState, oCheckboxState, Me.DesignMode)

    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' The base call runs first so MouseDown handlers have fired before the windowless helpers
        ' see the event.
        ucCustomFormWindowlessControlBase.ProcessMouseDown(Me, e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ucCustomFormWindowlessControlBase.ProcessMouseUp(Me, e)
    End Sub


    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ucCustomFormWindowlessControlBase.ProcessMouseMove(Me, e)
    End Sub


    ''' <summary>
    ''' Shows fieldinfo by hovering over with pressed control key or clears it.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Groupbox_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Try
            If mdTools.KeyIsDown(Keys.ControlKey) Then
                Dim oControl As Control
                Dim sTooltipText As String = ""

                ' Takes the first direct child whose bounds contain the pointer; children
                ' overlapping at that point are not considered.
                oControl =
                    Me.Controls.ToArray.FirstOrDefault(Function(c) c.Bounds.Contains(e.Location))

                If oControl Is Nothing Then
                    ' Over empty space, the tooltip shows only for a ucCustomFormGroupBox whose
                    ' create or edit rights are denied, and then it targets the box itself.
                    If TypeOf Me Is ucCustomFormGroupBox Then
                        Dim ocgrp As ucCustomFormGroupBox = CType(Me, ucCustomFormGroupBox)
                        If ocgrp.RightsStateCreate = clRightsManagement.enRightsState.enDeny OrElse ocgrp.RightsStateEdit = clRightsManagement.enRightsState.enDeny Then
                            oControl = Me
                            If ocgrp.RightsStateCreate = clRightsManagement.enRightsState.enDeny Then
                                sTooltipText = sTooltipText & _T("", Nothing)
                            End If
                            If ocgrp.RightsStateEdit = clRightsManagement.enRightsState.enDeny Then
                                sTooltipText = sTooltipText & _T("", Nothing)
                            End If
                        End If
                    End If
                ElseIf TypeOf oControl Is ICustomFormControl Then
                    Dim odef As mdFieldmap.FieldMap.Entry = FieldMap.FieldLookup(CType(oControl, ICustomFormControl).Extension.GetFieldID)
                    ' A child without a field map entry gets no tooltip, and the current one is
                    ' left showing.
                    If odef Is Nothing Then Return
                    sTooltipText =
                        String.Format("{0} ({1}) {2} {3}", odef.FriendlyName, odef.FieldID, odef.RealFieldName, odef.Comment)
                End If
                If IsNotEmpty(sTooltipText) Then
                    If moFieldInfoToolTip Is Nothing Then _
                        moFieldInfoToolTip = New ToolTip
                    ' Moving inside the control that already owns the tooltip keeps it instead of
                    ' flickering.
                    If dtx Is oControl Then _
                        Return
                    dtx = oControl
                    If moFieldInfoToolTip.Active Then _
                        moFieldInfoToolTip.Hide(Me)
                    ' The text is wrapped to 80 characters per line, placed 30 pixels right of the
                    ' pointer, and shown for 10000 ms.
                    moFieldInfoToolTip.Show(
                        String.Join(vbCrLf, WordWrap(sTooltipText, 80)), Me, e.X + 30, e.Y, 10000)
                End If
            Else
                ' Releasing Ctrl disposes the shared tooltip and clears dtx, so the next Ctrl
                ' hover starts fresh.
                If Not moFieldInfoToolTip Is Nothing Then
                    moFieldInfoToolTip.Dispose()
                    moFieldInfoToolTip = Nothing
                    dtx = Nothing
                End If
            End If

        Catch ex As Exception
            ' Hover errors are swallowed so a failed lookup never breaks mouse handling.
            SilentlyIgnoreException(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The null-conditional call is skipped when no ucCustomForm ancestor is found.
        FindAncestor(Of ucCustomForm)(Me, 100)?.RemoveToolTipEx(Parent)
        MyBase.Dispose(disposing)

        If Not moFieldInfoToolTip Is Nothing Then
            moFieldInfoToolTip.Dispose()
            moFieldInfoToolTip = Nothing
        End If
    End Sub

    Private Sub ucGroupBox_MouseMove(sender As Object, e As Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    End Sub

    ''' <summary>
    ''' Shadowing with Friend access lets code in this assembly call Select directly.
    ''' </summary>
    Friend Shadows Sub [Select]()
        MyBase.Select()
    End Sub

    ''' <summary>
    ''' Exposes the protected directed overload to this assembly, so callers can move focus into the
    ''' box forward or backward.
    ''' </summary>
    Friend Shadows Sub [Select](directed As Boolean, forward As Boolean)
        MyBase.Select(directed, forward)
    End Sub

End Class
