''' <summary>
''' Brings every open window whose area lies outside the main window's screen onto that screen,
''' at the same offset from the screen's working area where it fits, else at its top left.
''' </summary>
Public Class MoveAllWindowsToMainFormMonitor

    Public Sub Execute()
        Dim oMain As Form = mdForm.GetRunningMainForm()
        If oMain Is Nothing Then Return
        Dim rcTarget As Rectangle = Screen.FromControl(oMain).WorkingArea
        For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If oForm Is oMain OrElse Not oForm.Visible OrElse rcTarget.Contains(oForm.Bounds) Then Continue For
            If oForm.WindowState <> FormWindowState.Normal Then oForm.WindowState = FormWindowState.Normal
            Dim rcSource As Rectangle = Screen.FromControl(oForm).WorkingArea
            Dim oLocation As New Point(rcTarget.Left + oForm.Left - rcSource.Left, rcTarget.Top + oForm.Top - rcSource.Top)
            If Not rcTarget.Contains(New Rectangle(oLocation, oForm.Size)) Then oLocation = rcTarget.Location
            oForm.Location = oLocation
        Next
    End Sub

End Class
