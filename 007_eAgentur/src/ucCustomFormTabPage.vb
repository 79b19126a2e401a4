''' <summary>
''' A tab page that joins the custom form framework through ICustomFormControlContainer, passing its
''' control name to an extension object built with the page itself. Data maps to Enabled, so a
''' written value is converted by mdTypes.MakeBool and read back as a Boolean. Painting and mouse
''' moves go to shared routines of ucCustomFormWindowlessControlBase after the base handlers run.
''' When the page holds exactly one child and becomes narrower than that child's minimum width,
''' OnResize drops the child's right anchor or its docking and records the old value. It restores
''' that value once the page is wide enough again.
''' </summary>
Public Class ucCustomFormTabPage
    Inherits TabPage
    Implements ICustomFormControlContainer

    Private moExtension As New clCustomFormControlExtension(Me)
    Public ToolTipText As String
    Private mbReadOnly As Boolean = False
    ''' <summary>
    ''' Old child settings changed by OnResize, keyed by GetType(AnchorStyles) or
    ''' GetType(DockStyle), so each kind holds at most one entry and is removed when restored.
    ''' </summary>
    Private moDictChangedValues As New Dictionary(Of Type, Object)

    Public Sub New()
        DoubleBuffered = True
        ' UserPaint makes the page draw itself through OnPaint, where the windowless sub-items are
        ' painted.
        SetStyle(ControlStyles.UserPaint, True)
        ' Sets the style sheet colour from DefaultBackColor instead of the platform default.
        ResetBackColor()
        AutoScroll = True
    End Sub

    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControlContainer.Extension
        Get
            Return moExtension
        End Get
    End Property

    Public Property Data As Object Implements ICustomFormControlContainer.Data
        Get
            Return Enabled
        End Get
        Set(value As Object)
            Enabled = mdTypes.MakeBool(value)
        End Set
    End Property

    Public Property Caption As String
        Get
            Return Text
        End Get
        Set(value As String)
            Text = value
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
        End Set
    End Property

    Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "TabPage"
        End Get
    End Property

    Public Sub Zorder(o As Object) Implements ICustomFormControlContainer.Zorder
        BringToFront()
    End Sub

    Public Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property

    Public Overridable Property [ReadOnly] As Boolean
        Get
            Return mbReadOnly
        End Get
        Set(value As Boolean)
            mbReadOnly = value
            ' Passes the flag on to the child controls present at the time it is set.
            ucManagedControl.SetReadOnlyInCollection(mbReadOnly, Controls)
        End Set
    End Property

    Public Sub SetFocus() Implements ICustomFormControlContainer.SetFocus
        Me.Select()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        ucCustomFormWindowlessControlBase.PaintSubItems(Me, e)
    End Sub
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ucCustomFormWindowlessControlBase.ProcessMouseMove(Me, e)
    End Sub

    Public Overrides Property BackColor As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Private Function ShouldSerializeBackColor() As Boolean
        Return BackColor.Equals(DefaultBackColor)
    End Function

    Public Overrides Sub ResetBackColor()
        BackColor = DefaultBackColor
    End Sub

    Public Shared ReadOnly Property DefaultBackColor As Color
        Get
            Return clStyleSheet.BackColor
        End Get
    End Property

    Protected Overrides Sub OnResize(eventargs As EventArgs)
        If Controls.Count = 1 Then
            Dim oControl As Control = Controls(0)
            If Width < oControl.MinimumSize.Width Then
                ' For example, Anchor Top|Left|Right becomes Top|Left, so the child keeps its
                ' width instead of shrinking with the page.
                If oControl.Anchor.HasFlag(AnchorStyles.Right) OrElse oControl.Anchor.HasFlag(AnchorStyles.Bottom) Then
                    moDictChangedValues(GetType(AnchorStyles)) = oControl.Anchor
                    oControl.Anchor = oControl.Anchor And (Not AnchorStyles.Right)
                ElseIf oControl.Dock <> DockStyle.None Then
                    moDictChangedValues(GetType(DockStyle)) = oControl.Dock
                    ' Takes the docked size before undocking, then keeps its height and uses the
                    ' page width for its width.
                    Dim oSize As Size = oControl.Size
                    oControl.Dock = DockStyle.None
                    oControl.Size = New Size(Width, oSize.Height)
                End If
            Else
                ' Runs on every resize at or above the minimum width, but changes the child only
                ' when a value was stored earlier.
                If moDictChangedValues.ContainsKey(GetType(AnchorStyles)) Then
                    oControl.Anchor = CType(moDictChangedValues(GetType(AnchorStyles)), AnchorStyles)
                    moDictChangedValues.Remove(GetType(AnchorStyles))
                End If
                If moDictChangedValues.ContainsKey(GetType(DockStyle)) Then
                    oControl.Dock = CType(moDictChangedValues(GetType(DockStyle)), DockStyle)
                    moDictChangedValues.Remove(GetType(DockStyle))
                End If
            End If
        End If
        ' Base handling runs after the child changes, so Resize handlers see the child's updated
        ' settings.
        MyBase.OnResize(eventargs)
    End Sub

    Protected Overrides Sub AdjustFormScrollbars(displayScrollbars As Boolean)
        MyBase.AdjustFormScrollbars(displayScrollbars)
    End Sub

End Class
