Imports System.ComponentModel.Design
Imports System.Windows.Forms.Design

Namespace Design
Public Class ucSftComboDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner

    Protected Overrides Sub PostFilterProperties(properties As System.Collections.IDictionary)
        properties.Remove("Items")
        MyBase.PostFilterProperties(properties)
    End Sub

End Class

End Namespace
