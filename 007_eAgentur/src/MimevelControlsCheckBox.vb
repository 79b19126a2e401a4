''' <summary>
''' Paints the check box through the current theme unless the system theme is active.
''' </summary>
Public Class MimevelControlsCheckBox
    Inherits CheckBox

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        If clTheme.IsSystemTheme = False Then
            clTheme.Current.PaintCheckBox(Me, pevent)
        Else
            MyBase.OnPaint(pevent)
        End If
    End Sub
End Class
