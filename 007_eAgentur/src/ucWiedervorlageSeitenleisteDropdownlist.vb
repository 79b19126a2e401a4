''' <summary>
''' A user control that shows a button with the Wiedervorlage icon and, when dropped down, stretches
''' itself toward the bottom of its parent. ShouldDropDown records whether opening is wanted, and
''' ShowDroppedDown reflects whether the control is actually open. Being open also requires a
''' nonzero item count from the last list requery. A button click toggles the wish, and requery
''' results update the count, icon and actual state. Each change of the actual state raises
''' DroppedDownChanged, resizes the control and swaps the tooltip.
''' </summary>
Public Class ucWiedervorlageSeitenleisteDropdownlist


    'True if we are supposed to drop down. This will be true all the time if "is off" is chosen, and in auto mode
    'the value will be set by the parent
    Private mbShouldDropDown As Boolean = False

    'Set to true of we are currently drop down, independently of ShowDropDown
    Private mbCurrentlyDroppedDown As Boolean = False

    ''' <summary>
    ''' Item count from the most recent requery. It stays zero until
    ''' WiedervorlageListRequeryFinished has run, so enabling ShouldDropDown before then keeps the
    ''' control collapsed.
    ''' </summary>
    Private mnWiedervorlageCount As Integer = 0

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        btnDropDown.Text = ""
        btnDropDown.Image = IconStore.GetImage("wiedervorlageliste", 48, clIconStore.enIconState.NormalIcon)
    End Sub

    <System.ComponentModel.DefaultValueAttribute(False)>
    Public Property ShouldDropDown As Boolean
        Get
            Return mbShouldDropDown
        End Get
        Set(value As Boolean)

            ' Acts only on a real change, so assigning the same value again does not re-evaluate
            ' the count.
            If mbShouldDropDown <> value Then
                mbShouldDropDown = value

                If (value = True) Then
                    'Wiedervorlagen einblenden
                    ShowDroppedDown = (mnWiedervorlageCount > 0)
                Else
                    ShowDroppedDown = False
                End If

            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValueAttribute(False)>
    Public Property ShowDroppedDown As Boolean
        Get
            Return mbCurrentlyDroppedDown
        End Get
        Private Set(value As Boolean)
            ' Guarding on change keeps DroppedDownChanged and the resize from running when the
            ' same state is assigned again.
            If mbCurrentlyDroppedDown <> value Then
                mbCurrentlyDroppedDown = value
                RaiseEvent DroppedDownChanged(Me, EventArgs.Empty)
                Call RepositionDropdownPanel()
                If mbCurrentlyDroppedDown Then
                    ToolTip.SetToolTip(btnDropDown, _T("Seitenleiste ausblenden", Nothing))
                Else
                    ToolTip.SetToolTip(btnDropDown, _T("Seitenleiste einblenden", Nothing))
                End If
            End If
        End Set
    End Property

    Public Event DroppedDownChanged As EventHandler


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub OnParentChanged(e As EventArgs)
        MyBase.OnParentChanged(e)

        ' Hooking the parent's SizeChanged keeps the expanded height in step with the parent as it
        ' resizes.
        If (Not (Me.Parent Is Nothing)) Then
            'bind to the size event of the parent to reposition..
            AddHandler Me.Parent.SizeChanged,
                Sub()
                    RepositionDropdownPanel()
                End Sub
        End If
    End Sub

    ''' <summary>
    ''' Collapsed, the control is exactly as tall as the button. Expanded, it reaches from its Top
    ''' to a scaled margin above the parent's bottom. For example, with a parent height of 800, Top
    ''' of 100 and GetAutoScaledY(40) yielding 40, the height is 660.
    ''' </summary>
    Private Sub RepositionDropdownPanel()
        If Not mbCurrentlyDroppedDown Then
            Me.Height = btnDropDown.Height
        Else

            Me.Height = Parent.Height - GetAutoScaledY(40) - Me.Top
        End If
    End Sub


    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Friend ReadOnly Property HostingPanel As System.Windows.Forms.Panel
        Get
            Return Panel
        End Get
    End Property


    Private Sub btnDropDown_Click(sender As Object, e As EventArgs) Handles btnDropDown.Click
        ' The click toggles the wish rather than the actual state, so whether the control opens
        ' still depends on the item count.
        ShouldDropDown = Not ShouldDropDown
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
    End Sub


    Friend Sub WiedervorlageListRequeryFinished(moWiedervorlageList As clWiedervorlageList)
        ' Results arriving before the control has a handle are skipped entirely, and the count is
        ' not stored.
        If Me.IsHandleCreated Then
            mnWiedervorlageCount = moWiedervorlageList.GetListCurrentRecord().Count

            ' Invoke runs the update on the control's thread and blocks until it finishes.
            Me.Invoke(
                Sub()
                    btnDropDown.Enabled = mnWiedervorlageCount > 0

                    If mnWiedervorlageCount > 0 Then
                        btnDropDown.Image = IconStore.GetImageWithBadgeCount("wiedervorlageliste", 32, 16, mnWiedervorlageCount)
                        ' Opens only when already wanted; a nonzero count alone never expands the
                        ' control.
                        If ShouldDropDown Then
                            'neu laden und einblenden
                            ShowDroppedDown = True
                        End If

                    Else
                        btnDropDown.Image = IconStore.GetImage("wiedervorlageliste", 32, clIconStore.enIconState.DisabledIcon)
                        ' With no items the control collapses, but ShouldDropDown stays True, so
                        ' the next nonzero requery reopens it.
                        ShowDroppedDown = False
                    End If
                End Sub)
        End If

    End Sub


    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)

    End Sub


End Class
