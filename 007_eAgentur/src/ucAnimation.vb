''' <summary>Place of the activity animation in the main window's toolbar area.</summary>
Public Class ucAnimation
    Inherits UserControl
End Class
