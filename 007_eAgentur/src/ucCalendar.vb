''' <summary>
''' Calendar control of the custom forms (item type "Calendar"): a month calendar.
''' </summary>
Public Class ucCalendar
    Inherits UserControl

    Protected WithEvents ctrMonthCalendar As New MonthCalendar With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(ctrMonthCalendar)
    End Sub

    Public Sub SetFocus()
        ctrMonthCalendar.Focus()
    End Sub
End Class
