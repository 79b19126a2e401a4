' Lets controls on a ucCustomForm or ucGroupBox be painted and hit-tested by their parent instead
' of owning a Win32 window. The CreateHandle overrides raise HandleCreated without creating a
' window and record the control as windowless. The windowed container then calls PaintSubItems and
' ProcessMouseMove, ProcessMouseDown and ProcessMouseUp, which walk its children labels first,
' then by TabIndex, and forward painting and mouse input through IUcCustomFormWindowlessControl.
' Invalidation is sent on to the windowed ancestor, because a windowless control has no surface of
' its own. The text box and date box hand most behaviour to a WindowlessTextBoxBehaviourManager,
' and expose callback-site methods that reach the base members their Shadows properties hide,
' including a way to create a real handle when it is needed.
Imports System.Drawing.Design
Imports System.Runtime.InteropServices

#Disable Warning IDE1005
#Enable Warning IDE1005


#Region "ucCustomFormWindowless Controls"

''' <summary>
''' Abstract text box that runs windowless when CanCreateWindowless allows it; derived types must
''' supply WindowlessPaint.
''' </summary>
Public MustInherit Class ucCustomFormWindowlessTextBox
    Inherits TextBox
    Implements IUcCustomFormWindowlessControl
    Implements IUcCustomFormWindowlessControlManagerCallbackSite

    ''' <summary>
    ''' Assigned in the constructor body, which runs after the base TextBox constructor, so it is
    ''' Nothing only during base construction; the IsVisible setter checks for that case.
    ''' </summary>
    Friend manager As WindowlessTextBoxBehaviourManager = Nothing
    ''' <summary>
    ''' Keeps its own copy of the value given to PasswordChar, which is also passed to the base
    ''' TextBox.
    ''' </summary>
    Private _passwordChar As Char = ChrW(0)
    Private scriptRenderer As New ScriptRendererImpl

    Public Sub New()
        manager = New WindowlessTextBoxBehaviourManager(Me)
    End Sub

    ''' <summary>
    ''' The manager is disposed on every call, whether disposing is True or False.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        manager.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub DestroyHandle()
        ' A box painted by its parent asks the manager to invalidate its client area before the
        ' handle is destroyed.
        If manager.IsWindowLessCreated Then
            Invalidate()
        End If
        MyBase.DestroyHandle()
    End Sub

    Public ReadOnly Property [IsWindowLessCreated]() As Boolean Implements IUcCustomFormWindowlessControl.IsWindowLessCreated
        Get
            Return manager.IsWindowLessCreated
        End Get
    End Property

    ''' <summary>
    ''' Shadows, not Overrides: code holding a Control or TextBox reference still reads the base
    ''' TabStop, so windowless-aware callers must go through the interface, as GetTabStop does.
    ''' </summary>
    Public Shadows ReadOnly Property TabStop() As Boolean Implements IUcCustomFormWindowlessControl.TabStop
        Get
            Return manager.IUcCustomFormWindowlessControl_TabStop
        End Get
    End Property

    Public Shadows ReadOnly Property CanSelect() As Boolean Implements IUcCustomFormWindowlessControl.CanSelect
        Get
            Return manager.IUcCustomFormWindowlessControl_CanSelect
        End Get
    End Property

    Public Sub ActivateEditMode() Implements IUcCustomFormWindowlessControl.ActivateEditMode
        manager.ActivateEditMode()
    End Sub

    ''' <summary>
    ''' Nicer than "Visible". I've always misunderstood "Visible" as
    ''' the answer to the question "CAN this control be seen"
    ''' instead of the question "MUST this control be seen".
    ''' </summary>
    Public Shadows Property IsVisible() As Boolean Implements IUcCustomFormWindowlessControl.IsVisible
        Get
            ' Returns the manager's expected visibility, not Control.Visible, which does not
            ' reflect a control with no window.
            Return manager.ExpectedIsVisibleState
        End Get
        Set(ByVal value As Boolean)
            ' manager is Nothing only while the base constructor runs; the value then goes
            ' straight to the base property.
            If manager IsNot Nothing Then
                manager.Visible = value
            Else

                MyBase.Visible = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overloads hides the base property, so setting it both stores the value here and applies it
    ''' to the TextBox.
    ''' </summary>
    <System.ComponentModel.DefaultValue(ChrW(0))>
    <System.ComponentModel.LocalizableAttribute(True)>
    <System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.Repaint)>
    Public Overloads Property PasswordChar() As Char
        Get
            Return _passwordChar
        End Get
        Set(ByVal value As System.Char)
            _passwordChar = value
            MyBase.PasswordChar = value
        End Set
    End Property

    ''' <summary>
    ''' The base visibility changes first, then the manager is told the same value.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value)
        manager.OnSetVisibleCore(value)
    End Sub

    ''' <summary>
    ''' Draws the themed text box only for non-system themes; under the system theme nothing is
    ''' drawn here, and layoutRect is not read.
    ''' </summary>
    Protected Overridable Sub DrawWindowlessTextbox(ByVal gfx As Graphics, ByRef layoutRect As Rectangle)
        If Not clTheme.IsSystemTheme Then

            clTheme.Current.DrawTextbox(gfx, Me)
        End If
    End Sub

    Public Overridable Sub WindowlessMouseMove(ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseMove
    End Sub

    Protected ReadOnly Property CanCreateWindowless() As Boolean Implements IUcCustomFormWindowlessControl.CanCreateWindowless
        Get
            ' Windowless only directly under a ucCustomForm or ucGroupBox, and never for a
            ' multiline box, which always gets a real window.
            If TypeOf Me.Parent Is ucCustomForm OrElse TypeOf Me.Parent Is ucGroupBox Then
                If Me.Multiline Then Return False
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Protected Overrides Sub CreateHandle()
        ' A windowless text box never gets a Win32 window. It only raises HandleCreated so
        ' handle-dependent setup still runs, and the manager then treats it as painted by the
        ' parent. The designer, multiline boxes and parents other than ucCustomForm or ucGroupBox
        ' always get a real handle, and so does every box under Mono, whose text box asks for its
        ' window while the handle is being created.
        If CanCreateWindowless AndAlso Not DesignMode AndAlso Type.GetType("Mono.Runtime") Is Nothing Then
            'Factored out the behavior of the windowless control to send the basic events and create a few requisites (like handle-ability/initiated )
            OnHandleCreated(EventArgs.Empty)
            'Then specify it's windowless
            manager.SetIsWindowLessCreated(True)
        Else
            MyBase.CreateHandle()
            manager.SetIsWindowLessCreated(False)
        End If
    End Sub

    ''' <summary>
    ''' Called by the container's hit-testing with a MouseEventArgs in the container's coordinates;
    ''' the manager handles it.
    ''' </summary>
    Public Overridable Sub WindowlessMouseDown(ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseDown
        manager.WindowlessMouseDown(e)
    End Sub

    Public Overridable Sub WindowlessMouseUp(ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseUp
        manager.WindowlessMouseUp(e)
    End Sub

    ''' <summary>
    ''' Private, so only interface callers get the manager's conversion; a call through a TextBox
    ''' reference still reaches Control.PointToScreen.
    ''' </summary>
    Private Function PointToScreen1(ByVal pt As Point) As Point Implements IUcCustomFormWindowlessControl.PointToScreen
        Return manager.IUcCustomFormWindowlessControl_PointToScreen(pt)
    End Function

    Private Function PointToClient1(ByVal pt As Point) As Point Implements IUcCustomFormWindowlessControl.PointToClient
        Return manager.IUcCustomFormWindowlessControl_PointToClient(pt)
    End Function

    Public Function IsInside(ByVal location As Point) As Boolean Implements IUcCustomFormWindowlessControl.IsInside
        Return manager.IsInside(location)
    End Function

    Public Shadows Sub Invalidate() Implements IUcCustomFormWindowlessControl.Invalidate
        Invalidate(ClientRectangle)
    End Sub

    ''' <summary>
    ''' The flag is ignored; the whole client rectangle is invalidated.
    ''' </summary>
    Public Shadows Sub Invalidate(ByVal invalidateChildren As Boolean)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Every Invalidate overload of this class ends here, so the manager decides how the area is
    ''' repainted.
    ''' </summary>
    Public Shadows Sub Invalidate(ByVal rc As Rectangle) Implements IUcCustomFormWindowlessControl.Invalidate
        manager.Invalidate(rc)
    End Sub

    ''' <summary>
    ''' Calls MyBase.CreateHandle directly and skips the windowless branch of the CreateHandle
    ''' override, so the manager can give the box a real window.
    ''' </summary>
    Public Sub [CreateRealControlHandle]() Implements IUcCustomFormWindowlessControlManagerCallbackSite.CreateRealControlHandle
        MyBase.CreateHandle()
    End Sub

    ''' <summary>
    ''' Besides changing base visibility, moves the real window to the back of the parent's z-order.
    ''' </summary>
    Public Overridable Sub [BaseSetVisible](ByVal bVisible As Boolean) Implements IUcCustomFormWindowlessControlManagerCallbackSite.BaseSetVisible
        MyBase.Visible = bVisible
        MyBase.SendToBack()
    End Sub

    ''' <summary>
    ''' Gives the manager the real base values, which the shadowed TabStop and CanSelect properties
    ''' hide.
    ''' </summary>
    Public Function [BaseGetTabStop]() As Boolean Implements IUcCustomFormWindowlessControlManagerCallbackSite.BaseGetTabStop
        Return MyBase.TabStop
    End Function

    Public Function [BaseGetCanSelect]() As Boolean Implements IUcCustomFormWindowlessControlManagerCallbackSite.BaseGetCanSelect
        Return MyBase.CanSelect
    End Function

    ''' <summary>
    ''' Passes Nothing to the manager's InvalidateControlArea.
    ''' </summary>
    Friend Sub InvalidateControlArea()
        manager.InvalidateControlArea(Nothing)
    End Sub

    Friend MustOverride Sub WindowlessPaint(ByVal e As PaintEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessPaint

End Class


''' <summary>
''' Label drawn only by its parent: CanCreateWindowless is always True, so outside the designer it
''' never gets a window.
''' </summary>
Public Class ucCustomFormWindowlessLabel
    Inherits ucCustomFormWindowlessControlBase

    Private mbWordWrap As Boolean = False
    ''' <summary>
    ''' Holds alignment, trimming and wrap settings for OnPaint; the constructor starts it at
    ''' near/near, ellipsis trimming and NoWrap, matching WordWrap False.
    ''' </summary>
    Protected mStringFormat As StringFormat

    Public Sub New()
        BackColor = SystemColors.Window
        mStringFormat = New StringFormat
        mStringFormat.Alignment = StringAlignment.Near
        mStringFormat.LineAlignment = StringAlignment.Near
        mStringFormat.Trimming = StringTrimming.EllipsisCharacter
        mStringFormat.FormatFlags = StringFormatFlags.NoWrap
    End Sub

    <System.ComponentModel.CategoryAttribute("Appearance"), System.ComponentModel.DefaultValueAttribute(False)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property WordWrap() As Boolean
        Get
            Return mbWordWrap
        End Get
        Set(ByVal Value As Boolean)
            ' Turning wrap on sets FormatFlags to zero, which clears every flag, not only NoWrap;
            ' turning it off replaces all flags with NoWrap. The label is repainted only when the
            ' value really changes.
            If mbWordWrap <> Value Then
                mStringFormat.FormatFlags = If(Value, CType(0, StringFormatFlags), StringFormatFlags.NoWrap)
                Invalidate()
            End If
            mbWordWrap = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Appearance"), System.ComponentModel.DefaultValueAttribute(HorizontalAlignment.Left)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Public Property TextAlign() As HorizontalAlignment
        Get
            ' Any alignment outside the three handled falls through to Left.
            Select Case mStringFormat.Alignment
                Case StringAlignment.Near
                    Return HorizontalAlignment.Left
                Case StringAlignment.Center
                    Return HorizontalAlignment.Center
                Case StringAlignment.Far
                    Return HorizontalAlignment.Right
            End Select
            Return HorizontalAlignment.Left
        End Get
        Set(ByVal Value As HorizontalAlignment)
            Select Case Value
                Case HorizontalAlignment.Left
                    mStringFormat.Alignment = StringAlignment.Near
                Case HorizontalAlignment.Center
                    mStringFormat.Alignment = StringAlignment.Center
                Case HorizontalAlignment.Right
                    mStringFormat.Alignment = StringAlignment.Far
            End Select
            ' Besides storing the alignment, runs the AutoSize width check.
            Me.ResizeIfNecessary()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        ResizeIfNecessary()
    End Sub

    Protected Overrides Sub OnAutoSizeChanged(ByVal e As EventArgs)
        MyBase.OnAutoSizeChanged(e)
        ResizeIfNecessary()
    End Sub

    ''' <summary>
    ''' In windowless mode this runs from WindowlessPaint, in the coordinate space the manager
    ''' prepares.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Visible Then
            Dim rc As Rectangle = ClientRectangle

            ' A BackColor equal to SystemColors.Control skips the fill, so the parent's background
            ' shows; the default BackColor, SystemColors.Window, is filled.
            If BackColor <> SystemColors.Control Then
                Using br As New SolidBrush(BackColor)
                    e.Graphics.FillRectangle(br, rc)
                End Using
            End If

            ' Text starts 3 pixels down: a 100x20 client rectangle gives a text box at Y 3 with
            ' height 17.
            rc.Y += 3
            rc.Height -= 3
            If Enabled Then
                ' The brush comes from the shared cache and must not be disposed here.
                e.Graphics.DrawString(Text, Font, GetBrushFromColor(ForeColor), rc, mStringFormat)
            Else
                ' A disabled label is drawn etched: a Window-coloured copy offset by one pixel
                ' right and down, with GrayText on top.
                Dim rc2 = rc
                rc2.Offset(1, 1)
                e.Graphics.DrawString(Text, Font, SystemBrushes.Window, rc2, mStringFormat)
                e.Graphics.DrawString(Text, Font, SystemBrushes.GrayText, rc, mStringFormat)
            End If
        End If
    End Sub

    Private Sub ResizeIfNecessary()
        ' Only widens, never shrinks: with Width 80 and text measuring 120 the width becomes 120,
        ' and later text measuring 50 leaves it at 120. Measurement is single-line and ignores
        ' WordWrap.
        If AutoSize Then
            Dim szText = System.Windows.Forms.TextRenderer.MeasureText(Text, Font, ClientRectangle.Size, TextFormatFlags.SingleLine)
            If Width < szText.Width Then Width = szText.Width
        End If
    End Sub

    Public Overrides Sub WindowlessMouseMove(ByVal e As MouseEventArgs)
        Using pGraphics As Graphics = CreateGraphics()
            Dim iGraphicsWidth As Integer = clMimevel2023Theme.MeasureDisplayStringWidth(pGraphics, Me.Text, Font)
            ' The tooltip is considered when the label does not wrap or is shorter than 30
            ' auto-scaled pixels, and is shown only if the text is wider than the client area.
            If Not WordWrap OrElse Height < mdTools.GetAutoScaledY(30) Then
                'label is too small to display all the text.
                If iGraphicsWidth > ClientRectangle.Width Then
                    Try
                        ' Any exception while finding the ancestor form or showing the tooltip is
                        ' swallowed, so a mouse move never fails here.
                        Dim customForm As ucCustomForm = mdTools.FindAncestor(Of ucCustomForm)(Me, 100)
                        customForm.ShowToolTipEx(ToolTipIcon.None, Parent, Text, Location.X, Location.Y, False)
                        Return
                    Catch ex As Exception
                        Return
                    End Try
                End If
            End If
        End Using
    End Sub

    Public Overrides ReadOnly Property CanCreateWindowless As Boolean
        Get
            Return True
        End Get
    End Property
End Class

#End Region


#Region "Windowless control base class"
''' <summary>
''' Base for controls that, outside the designer, never have a window: the parent paints them and
''' routes mouse input to them, and they never take focus.
''' </summary>
Public MustInherit Class ucCustomFormWindowlessControlBase
    Inherits Control
    Implements IUcCustomFormWindowlessControl

    ''' <summary>
    ''' ReadOnly and created in the constructor; it supplies visibility, hit-testing, coordinate
    ''' conversion and the windowed ancestor used for invalidation.
    ''' </summary>
    Friend ReadOnly manager As WindowlessControlManager

    ''' <summary>
    ''' Shared by every instance of every derived type; entries are never removed, so one brush
    ''' lives per distinct colour for the whole process.
    ''' </summary>
    Private Shared cachedBrushes As New Dictionary(Of Color, Brush)

    Public MustOverride ReadOnly Property CanCreateWindowless As Boolean Implements IUcCustomFormWindowlessControl.CanCreateWindowless

    Protected Function GetBrushFromColor(color As Color) As Brush
        Dim cached As Brush = Nothing

        ' The first request for a colour creates and stores its brush; later requests return the
        ' same instance.
        If Not cachedBrushes.TryGetValue(color, cached) Then
            cached = New SolidBrush(color)
            cachedBrushes.Add(color, cached)
        End If

        Return cached
    End Function

    Public Sub New()
        manager = New WindowlessControlManager(Me)
    End Sub

    ''' <summary>
    ''' True until CreateHandle runs, which sets it to Not DesignMode.
    ''' </summary>
    Private m_isWindowLessCreated As Boolean = True
    Private lastOccupiedRectangle As Rectangle = Rectangle.Empty

    Public ReadOnly Property [IsWindowLessCreated]() As Boolean Implements IUcCustomFormWindowlessControl.IsWindowLessCreated
        Get
            Return m_isWindowLessCreated
        End Get
    End Property

    ''' <summary>
    ''' Always False, so GetTabStop and GetCanSelect fall back to the base Control values for these
    ''' controls.
    ''' </summary>
    Public Shadows ReadOnly Property TabStop() As Boolean Implements IUcCustomFormWindowlessControl.TabStop
        Get
            Return False
        End Get
    End Property

    Public Shadows ReadOnly Property CanSelect() As Boolean Implements IUcCustomFormWindowlessControl.CanSelect
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property [IsVisible]() As Boolean Implements IUcCustomFormWindowlessControl.IsVisible
        Get
            Return manager.ExpectedIsVisibleState
        End Get
    End Property

    Public Overloads Function PointToScreen(ByVal pt As Point) As Point Implements IUcCustomFormWindowlessControl.PointToScreen
        Return manager.IUcCustomFormWindowlessControl_PointToScreen(pt)
    End Function

    Public Overloads Function PointToClient(ByVal pt As Point) As Point Implements IUcCustomFormWindowlessControl.PointToClient
        Return manager.IUcCustomFormWindowlessControl_PointToClient(pt)
    End Function

    ''' <summary>
    ''' Outside the designer only HandleCreated is raised, with no window; the designer gets a real
    ''' handle so the control can be placed and selected.
    ''' </summary>
    Protected Overrides Sub CreateHandle()
        ' If in Design Mode, then for sure initialize a handle, otherwise disable it
        m_isWindowLessCreated = Not DesignMode
        If m_isWindowLessCreated Then
            OnHandleCreated(EventArgs.Empty)
        Else
            MyBase.CreateHandle()
        End If
    End Sub

    Public Sub ActivateEditMode() Implements IUcCustomFormWindowlessControl.ActivateEditMode
    End Sub

    Public Sub [WindowlessPaint](ByVal e As PaintEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessPaint
        ' The disposable returned by the manager is disposed after OnPaint, so whatever it set up
        ' on the parent's Graphics ends with this paint.
        Using manager.PrepareWindowlessCoordinateSpace(e, ClientRectangle)
            OnPaint(e)
        End Using
    End Sub

    Public Overridable Sub [WindowlessMouseMove](ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseMove
    End Sub

    Public Overridable Sub [WindowlessMouseDown](ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseDown
    End Sub

    Public Overridable Sub [WindowlessMouseUp](ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseUp
    End Sub

    Public Overridable Sub WindowlessMouseDblClick(ByVal e As MouseEventArgs)
    End Sub

    Public Function IsInside(ByVal pt As Point) As Boolean Implements IUcCustomFormWindowlessControl.IsInside
        Return manager.IsInside(pt)
    End Function

    Public Overloads Sub Invalidate() Implements IUcCustomFormWindowlessControl.Invalidate
        Invalidate(ClientRectangle)
    End Sub

    Public Overloads Sub Invalidate(ByVal invalidateChildren As Boolean)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Moves the rectangle into the windowed ancestor's coordinates: a client rectangle (0,0,50,20)
    ''' with an offset of (10,40) invalidates (10,40,50,20) there. Without a Parent nothing is
    ''' invalidated.
    ''' </summary>
    Public Overloads Sub Invalidate(ByVal rc As Rectangle) Implements IUcCustomFormWindowlessControl.Invalidate
        If Parent IsNot Nothing Then
            rc.Offset(manager.ClientToWindowedFormOffset)
            manager.ParentWindowedControl.Invalidate(rc)
        End If
    End Sub

    ''' <summary>
    ''' With no window of its own, a text change must ask the parent to repaint this area.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Paints a container's windowless children that report IsWindowLessCreated and IsVisible,
    ''' labels first; controls painted later are drawn over earlier ones.
    ''' </summary>
    Public Shared Sub PaintSubItems(ByVal container As Control, ByVal e As PaintEventArgs)
        For Each itm In GetSortedControls(container)
            If itm.IsWindowLessCreated AndAlso itm.IsVisible Then
                Dim gfxState As System.Drawing.Drawing2D.GraphicsState = Nothing
                Try
                    ' Each child paints between Save and Restore, so transforms or clips it sets
                    ' do not carry over to the next child or the container.
                    gfxState = e.Graphics.Save()
                    itm.WindowlessPaint(e)
                Finally
                    e.Graphics.Restore(gfxState)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first visible child whose IsInside accepts the point, in label-first order, so
    ''' where a label overlaps another control the label gets the input. IsWindowLessCreated is not
    ''' checked.
    ''' </summary>
    Private Shared Function FindWindowlessControl(ByVal container As Control, ByVal pt As Point) As IUcCustomFormWindowlessControl
        For Each itm In GetSortedControls(container)
            If itm.IsVisible AndAlso itm.IsInside(pt) Then
                Return itm
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The event is forwarded unchanged, in container coordinates; nothing happens when no child is
    ''' hit.
    ''' </summary>
    Public Shared Sub ProcessMouseMove(ByVal container As Control, ByVal e As MouseEventArgs)
        Dim itm As IUcCustomFormWindowlessControl = FindWindowlessControl(container, e.Location)
        If itm IsNot Nothing Then itm.WindowlessMouseMove(e)
    End Sub

    Public Shared Sub ProcessMouseDown(ByVal container As Control, ByVal e As MouseEventArgs)
        Dim itm As IUcCustomFormWindowlessControl = FindWindowlessControl(container, e.Location)
        If itm IsNot Nothing Then itm.WindowlessMouseDown(e)
    End Sub

    Public Shared Sub ProcessMouseUp(ByVal container As Control, ByVal e As MouseEventArgs)
        Dim itm As IUcCustomFormWindowlessControl = FindWindowlessControl(container, e.Location)
        If itm IsNot Nothing Then itm.WindowlessMouseUp(e)
    End Sub

    ''' <summary>
    ''' These overloads take the parent as well, do nothing, and are separate from the one-argument
    ''' handlers that the Process methods call.
    ''' </summary>
    Public Sub WindowlessMouseDown(ByVal oParent As Control, ByVal e As MouseEventArgs)
    End Sub

    Public Sub WindowlessMouseUp(ByVal oParent As Control, ByVal e As MouseEventArgs)
    End Sub

    Public Sub WindowlessMouseDblClick(ByVal oParent As Control, ByVal e As MouseEventArgs)
    End Sub

    ''' <summary>
    ''' ctl.TabStop reads the base Control property, because the interface version is Shadows; the
    ''' cast reaches the interface value when the base one is False.
    ''' </summary>
    Friend Shared Function GetTabStop(ByVal ctl As Control) As Boolean
        If ctl.TabStop Then Return True
        Dim iListItem As IUcCustomFormWindowlessControl = TryCast(ctl, IUcCustomFormWindowlessControl)
        If iListItem IsNot Nothing Then Return iListItem.TabStop
        Return False
    End Function

    Friend Shared Function GetCanSelect(ByVal ctl As Control) As Boolean
        If ctl.CanSelect Then Return True
        Dim iListItem As IUcCustomFormWindowlessControl = TryCast(ctl, IUcCustomFormWindowlessControl)
        If iListItem IsNot Nothing Then Return iListItem.CanSelect
        Return False
    End Function

    ''' <summary>
    ''' Restores a saved Graphics state when disposed, for use in a Using block.
    ''' </summary>
    Friend Class SavedGraphicsStateAutoRestore
        Implements IDisposable

        Private graphics As Graphics
        Private savedGfxState As System.Drawing.Drawing2D.GraphicsState

        Public Sub New(graphics As Graphics, savedGfxState As System.Drawing.Drawing2D.GraphicsState)
            Me.graphics = graphics
            Me.savedGfxState = savedGfxState
        End Sub

        ''' <summary>
        ''' Restores at most once: the state is cleared, so a second Dispose does nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Me.savedGfxState IsNot Nothing Then
                Me.graphics.Restore(Me.savedGfxState)
            End If
            savedGfxState = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Lazy iterator: the children are read and sorted when enumeration starts, and children that
    ''' are not IUcCustomFormWindowlessControl are left out.
    ''' </summary>
    Private Shared Iterator Function GetSortedControls(ByVal container As Control) As IEnumerable(Of IUcCustomFormWindowlessControl)
        ' OrderBy is stable, so equal TabIndex values keep their Controls order. With a text box
        ' at TabIndex 0, a label at 1 and a date box at 2, the result is label, text box, date
        ' box.
        Dim local = ExtensionMethods.OfType(Of Control)(container.Controls).OrderBy(Function(x) x.TabIndex).OfType(Of IUcCustomFormWindowlessControl)().ToList
        Dim nonLabels = From x In local Where Not TypeOf x Is ucCustomFormWindowlessLabel Select x
        For Each item In local.OfType(Of ucCustomFormWindowlessLabel)()
            Yield item
        Next
        For Each item In nonLabels
            Yield item
        Next
    End Function

End Class

#End Region

''' <summary>
''' Masked date box that, like the windowless text box, is drawn by its ucCustomForm or ucGroupBox
''' parent until the manager gives it a real window.
''' </summary>
Public Class ucCustomFormWindowlessDateControl
    Inherits MaskedTextBox
    Implements IUcCustomFormWindowlessControl
    Implements IUcCustomFormWindowlessControlManagerCallbackSite

    Private manager As WindowlessTextBoxBehaviourManager
    Private scriptRenderer As New ScriptRendererImpl

    Public Sub New()
        manager = New WindowlessTextBoxBehaviourManager(Me)
    End Sub

    Public ReadOnly Property [IsWindowLessCreated]() As Boolean Implements IUcCustomFormWindowlessControl.IsWindowLessCreated
        Get
            Return manager.IsWindowLessCreated
        End Get
    End Property

    Public Shadows ReadOnly Property TabStop() As Boolean Implements IUcCustomFormWindowlessControl.TabStop
        Get
            Return manager.IUcCustomFormWindowlessControl_TabStop
        End Get
    End Property

    Public Shadows ReadOnly Property CanSelect() As Boolean Implements IUcCustomFormWindowlessControl.CanSelect
        Get
            Return manager.IUcCustomFormWindowlessControl_CanSelect
        End Get
    End Property

    Public Sub ActivateEditMode() Implements IUcCustomFormWindowlessControl.ActivateEditMode
        manager.ActivateEditMode()
    End Sub

    ''' <summary>
    ''' Creates the real window directly, skipping the windowless branch of CreateHandle, then calls
    ''' OnRealHandleCreated so subclasses can do setup that needs the window.
    ''' </summary>
    Private Sub [CreateRealControlHandle]() Implements IUcCustomFormWindowlessControlManagerCallbackSite.CreateRealControlHandle
        MyBase.CreateHandle()
        OnRealHandleCreated()
    End Sub

    Protected Overridable Sub OnRealHandleCreated()
    End Sub

    ''' <summary>
    ''' Unlike the text box, does not change the z-order.
    ''' </summary>
    Private Sub [BaseSetVisible](ByVal bVisible As Boolean) Implements IUcCustomFormWindowlessControlManagerCallbackSite.BaseSetVisible
        MyBase.Visible = bVisible
    End Sub

    Private Function [BaseGetTabStop]() As Boolean Implements IUcCustomFormWindowlessControlManagerCallbackSite.BaseGetTabStop
        Return MyBase.TabStop
    End Function

    Public Function [BaseGetCanSelect]() As Boolean Implements IUcCustomFormWindowlessControlManagerCallbackSite.BaseGetCanSelect
        Return MyBase.CanSelect
    End Function

    Public Overloads Property [IsVisible]() As Boolean Implements IUcCustomFormWindowlessControl.IsVisible
        Get
            Return manager.ExpectedIsVisibleState
        End Get
        Set(ByVal value As Boolean)
            ' Stores the expected state in the manager itself before changing base visibility.
            manager.ExpectedIsVisibleState = value
            MyBase.Visible = value
        End Set
    End Property

    Public Overridable Sub WindowlessPaint(ByVal e As PaintEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessPaint

        ' Builds the full masked display string, with prompt characters and literals and the
        ' password character applied: for a mask 00/00/0000 with prompt '_' and no input this
        ' gives __/__/____.
        Dim str As String = MyBase.MaskedTextProvider.ToString(False, True, True, 0, MyBase.MaskedTextProvider.Length)

        ' The manager draws the string offset by (3,3) and uses the two-argument overload below as
        ' its background painter.
        manager.WindowlessPaint(e.Graphics, str, New Point(3, 3), AddressOf WindowlessPaint)
    End Sub

    ''' <summary>
    ''' Background painter for the manager: under a non-system theme fills BackColor over layoutRect
    ''' and draws the themed date frame; under the system theme it draws nothing.
    ''' </summary>
    Protected Overridable Sub WindowlessPaint(ByVal gfx As Graphics, ByRef layoutRect As Rectangle)
        If Not clTheme.IsSystemTheme Then
            Using p As New SolidBrush(Me.BackColor)
                gfx.FillRectangle(p, layoutRect)
            End Using

            clTheme.Current.DrawDateField(gfx, Me.Size, Me.BorderStyle, Me.ReadOnly, Me.Focused, Me.Enabled)
        End If
    End Sub

    Public Sub WindowlessMouseMove(ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseMove
    End Sub

    Protected ReadOnly Property CanCreateWindowless() As Boolean Implements IUcCustomFormWindowlessControl.CanCreateWindowless
        Get
            If TypeOf Me.Parent Is ucCustomForm OrElse TypeOf Me.Parent Is ucGroupBox Then
                If Me.Multiline Then Return False
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Protected Overrides Sub CreateHandle()
        ' Under Mono the box asks for its window while the handle is created: it gets a real one.
        If CanCreateWindowless AndAlso Not DesignMode AndAlso Type.GetType("Mono.Runtime") Is Nothing Then
            OnHandleCreated(EventArgs.Empty)

            manager.SetIsWindowLessCreated(True)
        Else
            MyBase.CreateHandle()
            manager.SetIsWindowLessCreated(False)
        End If
    End Sub

    Public Overridable Sub WindowlessMouseDown(ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseDown
        manager.WindowlessMouseDown(e)
    End Sub

    Public Sub WindowlessMouseUp(ByVal e As MouseEventArgs) Implements IUcCustomFormWindowlessControl.WindowlessMouseUp
        manager.WindowlessMouseUp(e)
    End Sub

    Private Function PointToScreen1(ByVal pt As Point) As Point Implements IUcCustomFormWindowlessControl.PointToScreen
        Return manager.IUcCustomFormWindowlessControl_PointToScreen(pt)
    End Function

    Private Function PointToClient1(ByVal pt As Point) As Point Implements IUcCustomFormWindowlessControl.PointToClient
        Return manager.IUcCustomFormWindowlessControl_PointToClient(pt)
    End Function

    ''' <summary>
    ''' True until the first Leave arrives, whatever happens to that Leave.
    ''' </summary>
    Private mbIgnoreFirstLeave As Boolean = True

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        ' The first Leave is swallowed only while there is no real window; a windowless
        ' CreateHandle raises HandleCreated without a window, so IsHandleCreated stays False.
        ' Every later Leave is passed on.
        If mbIgnoreFirstLeave AndAlso Not IsHandleCreated Then
            mbIgnoreFirstLeave = False
        Else
            MyBase.OnLeave(e)
            mbIgnoreFirstLeave = False
        End If
    End Sub

    Public Function IsInside(ByVal location As Point) As Boolean Implements IUcCustomFormWindowlessControl.IsInside
        Return manager.IsInside(location)
    End Function

    Public Shadows Sub Invalidate() Implements IUcCustomFormWindowlessControl.Invalidate
        Invalidate(ClientRectangle)
    End Sub

    Public Shadows Sub Invalidate(ByVal invalidateChildren As Boolean)
        Invalidate()
    End Sub

    Public Shadows Sub Invalidate(ByVal rc As Rectangle) Implements IUcCustomFormWindowlessControl.Invalidate
        manager.Invalidate(rc)
    End Sub

    ''' <summary>
    ''' Friend entry point that lets other code in the assembly end edit mode through the manager.
    ''' </summary>
    Friend Sub DeactivateEditMode()
        manager.DeactivateEditMode()
    End Sub
End Class

#Enable Warning IDE1005
#Enable Warning IDE1005
