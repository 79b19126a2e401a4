Friend Class WindowlessControlManager
  Inherits NativeWindow
  'base class that provides some additional functionality to controls that
  '
  '* render themselves into the Windows GDI buffer to lower the requirement for windows handles.
  '
  '* Implements functionality for editable windowless controls (e.g. TextBox)

  Protected owner As Windows.Forms.Control
  Protected windowlessOwner As IUcCustomFormWindowlessControl
  Protected ownerCallbacks As IUcCustomFormWindowlessControlManagerCallbackSite

  'used to avoid recursion if we invalidate the wrapped control instance during call to overidden OnInvalidated
  Private mInvalidateRecursionLock As mdTools.clAutoLock = New mdTools.clAutoLock()
  Private lastOccupiedRectangle As Rectangle = Rectangle.Empty
  Protected mbIsWindowLessCreated As Boolean

  Friend Sub New(ctl As Windows.Forms.Control)
    owner = ctl
    windowlessOwner = TryCast(owner, IUcCustomFormWindowlessControl)
    ownerCallbacks = TryCast(owner, IUcCustomFormWindowlessControlManagerCallbackSite)

    'Windowless control keeps all state if rendered windowless.
    'Some state can only be modified in windowless mode (e.g. BackColor). 
    'All requerments for modifing control state must be processed within the control.
    'And toggling the windowless state (e.g. call Focus() ) should not be needed.
    AddHandler owner.BackColorChanged, AddressOf OnBackColorChanged
    AddHandler owner.VisibleChanged, AddressOf OnVisibleChanged
    AddHandler owner.EnabledChanged, AddressOf OnEnabledChanged
    AddHandler owner.ForeColorChanged, AddressOf OnForeColorChanged
    AddHandler owner.FontChanged, AddressOf OnFontChanged
    AddHandler owner.SizeChanged, AddressOf OnSizeChanged
    AddHandler owner.LocationChanged, AddressOf OnLocationChanged
    AddHandler owner.TextChanged, AddressOf OnTextChanged
    'Hint: we can't trap Move event because it's not called during reparenting
    'but this can be done with the location changed event

    'The windowless control don't get invalidation updates from the framework
    'This griss use invalidation updates to Update the control state and call mgr.Invalidation() to request a invalidation from the control host
    AddHandler owner.Invalidated,
      Sub(s As Object, e As InvalidateEventArgs)
        If mInvalidateRecursionLock.IsLocked Then Return
        InvalidateControlArea(e.InvalidRect)
      End Sub
  End Sub

  Public Sub InvalidateControlArea(Optional rc As Rectangle? = Nothing)
    If Not Me.ShowRealTextBoxControl AndAlso ParentWindowedControl IsNot Nothing Then
      Dim rcActual As Rectangle
      If rc IsNot Nothing Then rcActual = rc.Value Else rcActual = New Rectangle(Point.Empty, owner.Size)
      rcActual.Offset(Me.ClientToWindowedFormOffset)
      Using mInvalidateRecursionLock.Lock
        Me.ParentWindowedControl.Invalidate(rcActual, True)
      End Using
    End If
  End Sub


  Friend Function IUcCustomFormWindowlessControl_PointToScreen(pt As Drawing.Point) As Drawing.Point
    pt.Offset(ClientToWindowedFormOffset)
    Return ParentWindowedControl.PointToScreen(pt)
  End Function

  Friend Function IUcCustomFormWindowlessControl_PointToClient(pt As Drawing.Point) As Drawing.Point
    pt.Offset(-ClientToWindowedFormOffset.X, -ClientToWindowedFormOffset.Y)
    Return ParentWindowedControl.PointToClient(pt)
  End Function

  Friend Function IsInside(location As Point) As Boolean
    Return lastOccupiedRectangle.Contains(location)
  End Function

  Friend Function PrepareWindowlessCoordinateSpace(e As PaintEventArgs, clientRectangle As Rectangle) As ucCustomFormWindowlessControlBase.SavedGraphicsStateAutoRestore
    Return PrepareWindowlessCoordinateSpace(e.Graphics, clientRectangle)
  End Function

  Friend Function PrepareWindowlessCoordinateSpace(gfx As Graphics, clientRectangle As Rectangle) As ucCustomFormWindowlessControlBase.SavedGraphicsStateAutoRestore

    Dim handleClippingRegion As Drawing.Drawing2D.GraphicsState = gfx.Save()

    gfx.TranslateTransform(ClientToWindowedFormOffset.X, ClientToWindowedFormOffset.Y)

    'The WindowLessControl paints into the clipping rectangle of its ParentControl
    'Thus acces is given
    gfx.Clip = New Region(clientRectangle)

    'Invalidate() Call will be translated to ParentControl.Invalidate(clientRectangle,True)
    'Requester won't see the window updates until control invalidation is processed by requester control
    lastOccupiedRectangle = clientRectangle
    lastOccupiedRectangle.Offset(ClientToWindowedFormOffset)

    Return New ucCustomFormWindowlessControlBase.SavedGraphicsStateAutoRestore(gfx, handleClippingRegion)
  End Function


  Friend ReadOnly Property ClientToWindowedFormOffset As Point
    Get
      'this control may be renderes in windowless or windowed mode
      'This function returns the offset of the owned wrapped control client area to the Windows Form client area
      Dim relativeClientLocation As New Point(0, 0)
      If TypeOf owner.Parent Is ucCustomFormWindowlessControlBase Then
        relativeClientLocation = CType(owner.Parent, ucCustomFormWindowlessControlBase).manager.ClientToWindowedFormOffset
      End If
      relativeClientLocation.Offset(owner.Left, owner.Top)
      Return relativeClientLocation
    End Get
  End Property
  Friend ReadOnly Property ParentWindowedControl As Windows.Forms.Control
    Get
      Dim retValue As Windows.Forms.Control
      If owner.IsHandleCreated Then
        retValue = owner.Parent
      Else
        Dim ParentWindowLessControl As ucCustomFormWindowlessControlBase = TryCast(owner.Parent, ucCustomFormWindowlessControlBase)
        If ParentWindowLessControl IsNot Nothing Then
          retValue = ParentWindowLessControl.manager.ParentWindowedControl
        Else
          retValue = owner.Parent
        End If
      End If
      Return retValue
    End Get
  End Property

  Public Sub Invalidate()
    owner.Invalidate()
  End Sub

  Public Sub Invalidate(ByVal rc As Rectangle)
    If owner.Parent IsNot Nothing Then
      rc.Offset(Me.ClientToWindowedFormOffset)
      Me.ParentWindowedControl.Invalidate(rc)
    End If
  End Sub

  Private Sub OnDisplayRectangleChanging()
    'the lastdrawn area may be wrong now
    If ParentWindowedControl IsNot Nothing AndAlso Not owner.IsHandleCreated Then
      If Not lastOccupiedRectangle.IsEmpty Then
        ParentWindowedControl.Invalidate(lastOccupiedRectangle)
      End If
      Invalidate()
    End If
  End Sub

  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
    MyBase.WndProc(m)
  End Sub

  Public ReadOnly Property IsWindowLessCreated As Boolean
    Get
      Return mbIsWindowLessCreated
    End Get
  End Property

  Public ReadOnly Property IUcCustomFormWindowlessControl_TabStop As Boolean
    Get
      If ShowRealTextBoxControl Then
        Return ownerCallbacks.BaseGetTabStop()
      Else
        Return True
      End If
    End Get
  End Property

  Public ReadOnly Property IUcCustomFormWindowlessControl_CanSelect As Boolean
    Get
      If ShowRealTextBoxControl Then
        Return ownerCallbacks.BaseGetCanSelect()
      Else
        'derived from ControlStyles.Select = SetStyle(ControlStyles.Selectable, True);
        Return owner.TabStop AndAlso owner.Enabled AndAlso Me.Visible

      End If

    End Get
  End Property


  Public Sub ActivateEditMode()
    If ExpectedIsVisibleState Then
      Me.ShowRealTextBoxControl = True
    End If
  End Sub

  Public Sub DeactivateEditMode()
    Me.ShowRealTextBoxControl = False
  End Sub

  Private mbShowRealTextBoxControl As Boolean
  'The RealTextBoxControlMode HasTo be synched with the Visible state of Encapsulated control
  Friend Property ShowRealTextBoxControl As Boolean
    Get
      Return mbShowRealTextBoxControl
    End Get
    Set(value As Boolean)
      mbShowRealTextBoxControl = value
      If value Then
        If Not owner.IsHandleCreated Then
          ownerCallbacks.CreateRealControlHandle()
          OnRealHandleCreated()
        End If
        SetRealTextboxVisible(True)
      Else
        If windowlessOwner.CanCreateWindowless Then
          'maybe triggered by SetWindowlessMode() call
          SetRealTextboxVisible(False)
        End If
      End If
    End Set
  End Property

  Protected Overridable Sub OnRealHandleCreated()
    'Derived class can setup the real control instance before activation
  End Sub

  Protected Overridable Sub SetRealTextboxVisible(bVisible As Boolean)
    mbIgnoreVisibleStateChange = True
    ownerCallbacks.BaseSetVisible(bVisible)
    mbIgnoreVisibleStateChange = False
  End Sub

  'the visible state if control is windowless and windows handle <>0
  Friend ExpectedIsVisibleState As Boolean = True
  Private mbIgnoreVisibleStateChange As Boolean
  Friend Sub OnSetVisibleCore(value As Boolean)
    If mbIgnoreVisibleStateChange Then Return
    Me.ExpectedIsVisibleState = value
    If Not value AndAlso Not mbShowRealTextBoxControl Then
      'grid.cs: SetVisibleCore() calls Invalidate() before hiding control. ??
      'so we automatically invalidate the area
      InvalidateControlArea()
    End If
  End Sub

  Public Property Visible As Boolean
    Get
      Return Me.ExpectedIsVisibleState
    End Get
    Set(value As Boolean)
      'this triggers OnVisibleChanged() call that will call OnSetVisibleCore() if allowed (IgnoreVisibleChanged=false)
      ownerCallbacks.BaseSetVisible(value)
    End Set
  End Property

  Friend Sub SetIsWindowLessCreated(bIsWindowlessCreated As Boolean)
    mbIsWindowLessCreated = bIsWindowlessCreated
  End Sub

  Public Sub WindowlessMouseMove(e As MouseEventArgs)
  End Sub

  Public Sub WindowlessMouseUp(e As MouseEventArgs)
  End Sub

  Private Sub OnBackColorChanged(sender As Object, e As EventArgs)
    InvalidateControlArea()
  End Sub
  Private Sub OnVisibleChanged(sender As Object, e As EventArgs)
    InvalidateControlArea()
  End Sub
  Private Sub OnEnabledChanged(sender As Object, e As EventArgs)
    InvalidateControlArea()
  End Sub
  Private Sub OnForeColorChanged(sender As Object, e As EventArgs)
    InvalidateControlArea()
  End Sub
  Private Sub OnFontChanged(sender As Object, e As EventArgs)
    InvalidateControlArea()
  End Sub
  Private Sub OnSizeChanged(sender As Object, e As EventArgs)
    OnDisplayRectangleChanging()
  End Sub
  Private Sub OnLocationChanged(sender As Object, e As EventArgs)
    OnDisplayRectangleChanging()
  End Sub
  Private Sub OnTextChanged(sender As Object, e As EventArgs)
    InvalidateControlArea()
  End Sub

End Class

'Implements functionality for editable windowless controls (e.g. TextBox)
Friend Class WindowlessActivatableControlManager
  Inherits WindowlessControlManager

  Friend Sub New(ctl As Control)
    MyBase.New(ctl)

  End Sub

  'a click into the windowless painted control shows the real control for editing
  Public Sub WindowlessMouseDown(e As MouseEventArgs)
    ActivateEditMode()
    owner.Focus()
  End Sub
End Class
