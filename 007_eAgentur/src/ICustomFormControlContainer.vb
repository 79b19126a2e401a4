''' <summary>
''' A custom form control that holds other custom form controls (frame, tab control, tab page).
''' </summary>
Public Interface ICustomFormControlContainer
    Inherits ICustomFormControl

    Sub Zorder(o As Object)
End Interface
