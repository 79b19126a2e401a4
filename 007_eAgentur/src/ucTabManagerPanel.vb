Imports System.ComponentModel

''' <summary>
''' One step of a ucTabManager. Style tells whether it is the first, a middle or the last step,
''' which sets the buttons shown with it.
''' </summary>
<Designer(GetType(Design.ucTabManagerPanelDesigner))>
Public Class ucTabManagerPanel
    Inherits Panel

    Public Property Style As ucTabManager.enTabStyle = ucTabManager.enTabStyle.enNormal
End Class
