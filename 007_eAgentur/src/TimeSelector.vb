''' <summary>
''' Time column beside the calendar of a date field with time: the times of the day in steps of a
''' quarter of an hour. Choosing one sets Value and raises Changed; a double click or Enter raises
''' TimeSelected as well. A Value between two steps stays as it is until a step is chosen.
''' </summary>
Public Class TimeSelector
    Inherits UserControl

    Public Event Changed(sender As Object, e As EventArgs)
    Public Event TimeSelected(sender As Object, e As EventArgs)

    Private Const cnStepMinutes As Integer = 15
    Private WithEvents lstTimes As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
    Private mtsValue As TimeSpan
    Private mbSetting As Boolean

    Public Sub New()
        For nMinutes As Integer = 0 To 24 * 60 - 1 Step cnStepMinutes
            lstTimes.Items.Add(TimeSpan.FromMinutes(nMinutes).ToString("hh\:mm"))
        Next
        Controls.Add(lstTimes)
        Width = 60
    End Sub

    Public Property Value As TimeSpan
        Get
            Return mtsValue
        End Get
        Set(value As TimeSpan)
            mtsValue = value
            mbSetting = True
            lstTimes.SelectedIndex = If(value.TotalMinutes Mod cnStepMinutes = 0, CInt(value.TotalMinutes / cnStepMinutes) Mod lstTimes.Items.Count, -1)
            mbSetting = False
        End Set
    End Property

    Private Sub lstTimes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstTimes.SelectedIndexChanged
        If mbSetting OrElse lstTimes.SelectedIndex < 0 Then Exit Sub
        mtsValue = TimeSpan.FromMinutes(lstTimes.SelectedIndex * cnStepMinutes)
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    Private Sub lstTimes_DoubleClick(sender As Object, e As EventArgs) Handles lstTimes.DoubleClick
        If lstTimes.SelectedIndex >= 0 Then RaiseEvent TimeSelected(Me, EventArgs.Empty)
    End Sub

    Private Sub lstTimes_KeyDown(sender As Object, e As KeyEventArgs) Handles lstTimes.KeyDown
        If e.KeyCode = Keys.Enter AndAlso lstTimes.SelectedIndex >= 0 Then RaiseEvent TimeSelected(Me, EventArgs.Empty)
    End Sub

End Class
