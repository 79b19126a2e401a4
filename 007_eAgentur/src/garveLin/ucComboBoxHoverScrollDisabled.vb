' A combo box that does not handle the scroll message itself; it forwards the message to the
' nearest enclosing Panel so the surrounding container scrolls instead.
Imports eAgentur
Imports System.Runtime.InteropServices

Namespace Global.garveLin
Class ucComboBoxHoverScrollDisabled
    Inherits ComboBox

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        'Send unused scroll to control - dataexplorer so that tabs can be scrolled
        If m.Msg = &H20A Then
            Dim oParent As Control = Me.Parent
            ' Walks up the parents to the first Panel; if there is none, the message is neither
            ' forwarded nor passed to the base handler.
            Do While oParent IsNot Nothing
                If TypeOf oParent Is Panel Then Exit Do

                oParent = oParent.Parent
            Loop
            If oParent IsNot Nothing Then
                Dim foreignWindowHandle As IntPtr = oParent.Handle
                'Sendung weiterleiten
                mdTools.SendMessage(New HandleRef(Control.FromHandle(foreignWindowHandle), foreignWindowHandle), m.Msg, m.WParam, m.LParam)
                'Nachrichtenverarbeitung fortsetzen
                m.Result = System.IntPtr.Zero
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

End Class
End Namespace
