''' <summary>
''' Calls of the WindowlessControlManager back into the windowed base of its control.
''' </summary>
Public Interface IUcCustomFormWindowlessControlManagerCallbackSite
    Sub CreateRealControlHandle()
    Sub BaseSetVisible(bVisible As Boolean)
    Function BaseGetTabStop() As Boolean
    Function BaseGetCanSelect() As Boolean
End Interface
