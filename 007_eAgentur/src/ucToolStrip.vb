''' <summary>Toolbar of the program's windows; a ribbon can be placed in it.</summary>
Public Class ucToolStrip
    Inherits ToolStrip

    Public Sub New()
        MyBase.New()
    End Sub

    Public Function AddRibbon(bStretchToFill As Boolean) As ucRibbon
        Dim oRibbon As New ucRibbon
        oRibbon.AttachToToolbar(Me, bStretchToFill)
        Return oRibbon
    End Function
End Class
