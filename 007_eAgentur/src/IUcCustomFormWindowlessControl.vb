''' <summary>
''' A control of a custom form that can paint itself into its parent's buffer without a window
''' handle of its own (see WindowlessControlManager); the parent forwards paint and mouse events.
''' </summary>
Public Interface IUcCustomFormWindowlessControl
    ReadOnly Property IsWindowLessCreated As Boolean
    ReadOnly Property CanCreateWindowless As Boolean
    ReadOnly Property TabStop As Boolean
    ReadOnly Property CanSelect As Boolean
    ReadOnly Property IsVisible As Boolean
    Sub ActivateEditMode()
    Sub WindowlessPaint(e As PaintEventArgs)
    Sub WindowlessMouseMove(e As MouseEventArgs)
    Sub WindowlessMouseDown(e As MouseEventArgs)
    Sub WindowlessMouseUp(e As MouseEventArgs)
    Function PointToScreen(pt As Point) As Point
    Function PointToClient(pt As Point) As Point
    Function IsInside(pt As Point) As Boolean
    Sub Invalidate()
    Sub Invalidate(rc As Rectangle)
End Interface
