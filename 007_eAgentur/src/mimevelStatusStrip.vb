''' <summary>Status bar of the data explorer windows.</summary>
Public Class mimevelStatusStrip
    Inherits StatusStrip
End Class
