' Builds the whole dialog in code inside the constructor. A two-column TableLayoutPanel puts the
' optional system icon at top left, the message texts to its right and the option buttons below
' them, and the form auto-sizes around it. Button clicks and the timer tick set Result and then
' close. Escape and the title-bar close button close without touching Result. The timer exists
' only for a positive timeout, so Dispose checks it for Nothing.
Imports garveLin.Net.Tools.TaskDialog

''' <summary>
''' Meldungsdialog von mdTools.ShowInfo: Hauptmeldung, Zusatztext, aufklappbare Details und je
''' Auswahlmöglichkeit eine Schaltfläche. Result ist der Rückgabewert der gewählten, -1 beim
''' Schließen ohne Wahl und nTimeoutResult nach Ablauf von nTimeoutMs.
''' </summary>
Friend Class frmTaskDialog
    Inherits Form

    Public Property Result As Integer = -1

    Private WithEvents moTimer As Timer
    Private ReadOnly mnTimeoutResult As Integer

    Public Sub New(ByVal strTitle As String, ByVal strMainMessage As String, ByVal strSubMessage As String, ByVal strDetails As String,
                   ByVal lstOptions As List(Of KeyValuePair(Of String, Integer)), ByVal eIcon As TaskDialogIcon, ByVal bCancelable As Boolean,
                   ByVal nTimeoutMs As Integer, ByVal nTimeoutResult As Integer)
        Text = If(IsEmpty(strTitle), SoftwareName, strTitle)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ' When the dialog is not cancelable, the title-bar close button is hidden. The KeyDown
        ' handler also checks ControlBox, so Escape is ignored too.
        ControlBox = bCancelable
        ShowInTaskbar = False
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' KeyPreview lets the form see Escape first, even while a button has the focus.
        KeyPreview = True

        Dim nWidth = mdTools.GetAutoScaledX(420)
        Dim pnlMain As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(mdTools.GetAutoScaledX(10))}
        Dim oIcon = GetSystemIcon(eIcon)
        If oIcon IsNot Nothing Then pnlMain.Controls.Add(New PictureBox With {.Image = oIcon.ToBitmap, .SizeMode = PictureBoxSizeMode.AutoSize}, 0, 0)

        Dim pnlText As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}
        ' A maximum height of 0 leaves the height free, so text wider than nWidth wraps onto more
        ' lines instead of widening the dialog.
        pnlText.Controls.Add(New Label With {.Text = strMainMessage, .AutoSize = True, .MaximumSize = New Size(nWidth, 0), .Font = New Font(Font, FontStyle.Bold)})
        If IsNotEmpty(strSubMessage) Then pnlText.Controls.Add(New Label With {.Text = strSubMessage, .AutoSize = True, .MaximumSize = New Size(nWidth, 0)})
        If IsNotEmpty(strDetails) Then
            Dim txtDetails As New TextBox With {.Text = strDetails, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
                                                .Size = New Size(nWidth, mdTools.GetAutoScaledY(120)), .Visible = False}
            Dim lnkDetails As New LinkLabel With {.Text = _T("Details"), .AutoSize = True}
            ' The details box starts hidden; toggling it makes the auto-sized panels, and with
            ' them the form, grow or shrink.
            AddHandler lnkDetails.LinkClicked, Sub() txtDetails.Visible = Not txtDetails.Visible
            pnlText.Controls.Add(lnkDetails)
            pnlText.Controls.Add(txtDetails)
        End If
        pnlMain.Controls.Add(pnlText, 1, 0)

        Dim pnlButtons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True}
        For Each kvp In lstOptions
            ' The value is copied into a loop-local variable so each button's handler returns its
            ' own option value, not the last one.
            Dim nValue = kvp.Value
            Dim btn As New Button With {.Text = kvp.Key, .AutoSize = True, .MinimumSize = New Size(mdTools.GetAutoScaledX(90), 0), .MaximumSize = New Size(nWidth, 0)}
            AddHandler btn.Click, Sub()
                                      Result = nValue
                                      Close()
                                  End Sub
            pnlButtons.Controls.Add(btn)
            ' The first option becomes the Enter-key button; with an empty option list there is
            ' none.
            If AcceptButton Is Nothing Then AcceptButton = btn
        Next
        pnlMain.Controls.Add(pnlButtons, 1, 1)
        Controls.Add(pnlMain)

        mnTimeoutResult = nTimeoutResult
        If nTimeoutMs > 0 Then
            ' Example: nTimeoutMs 5000 closes the dialog about five seconds after construction
            ' with nTimeoutResult, unless a button is chosen first.
            moTimer = New Timer With {.Interval = nTimeoutMs}
            moTimer.Start()
        End If
    End Sub

    Private Shared Function GetSystemIcon(ByVal eIcon As TaskDialogIcon) As Icon
        ' Any value not listed, Information included, falls through to the Information icon. None
        ' yields no picture box, which leaves column 0 empty.
        Select Case eIcon
            Case TaskDialogIcon.Error : Return SystemIcons.Error
            Case TaskDialogIcon.Warning : Return SystemIcons.Warning
            Case TaskDialogIcon.Shield : Return SystemIcons.Shield
            Case TaskDialogIcon.Question : Return SystemIcons.Question
            Case TaskDialogIcon.None : Return Nothing
        End Select
        Return SystemIcons.Information
    End Function

    Private Sub moTimer_Tick(sender As Object, e As EventArgs) Handles moTimer.Tick
        ' The timer is stopped first so a further tick cannot fire while the form is closing.
        moTimer.Stop()
        Result = mnTimeoutResult
        Close()
    End Sub

    Private Sub frmTaskDialog_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape AndAlso ControlBox Then Close()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then moTimer?.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
