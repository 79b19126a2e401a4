''' <summary>
''' Start window (and about box): program icon, name, version and the progress of the start.
''' </summary>
Public Class frmSplash
    Inherits Form

    ''' <summary>
    ''' The splash that was built last; HideAfterLogin clears it only if it is still this window.
    ''' </summary>
    Private Shared moInstance As frmSplash
    Private WithEvents moProgress As clProgressCallback

    Friend WithEvents pbIcon As PictureBox
    Friend WithEvents lblSoftware As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblMessage As Label
    Friend WithEvents pbProgress As ProgressBar

    ''' <summary>The splash shown at the moment, or Nothing.</summary>
    Public Shared ReadOnly Property Instance As frmSplash
        Get
            Return moInstance
        End Get
    End Property

    ''' <param name="bShowVersion">Shows the version under the name.</param>
    Public Sub New(bShowVersion As Boolean)
        InitializeComponent()
        lblSoftware.Text = SoftwareName
        lblVersion.Visible = bShowVersion
        lblVersion.Text = _TF("Version {0}", mdAutoUpdate.GetMyVersion(True))
        If SoftwareIcon IsNot Nothing Then
            Icon = SoftwareIcon
            pbIcon.Image = SoftwareIcon.ToBitmap()
        End If
        ' Building a new splash replaces any earlier instance as the one HideSplash closes.
        moInstance = Me
    End Sub

    ''' <summary>Start progress shown in the bar; Nothing hides the bar (about box).</summary>
    Public Property Progress As clProgressCallback
        Get
            Return moProgress
        End Get
        Set(value As clProgressCallback)
            moProgress = value
            ' Nothing hides both the bar and the message line, as in the about box.
            pbProgress.Visible = value IsNot Nothing
            lblMessage.Visible = value IsNot Nothing
        End Set
    End Property

    Private Sub moProgress_Changed() Handles moProgress.Changed
        If IsDisposed Then Return
        ' Changed may come from another thread; BeginInvoke posts the call to the UI thread, where
        ' this method runs again.
        If InvokeRequired Then
            BeginInvoke(Sub() moProgress_Changed())
            Return
        End If
        ' The value is clamped to 0 to 100, the bar's default range, which it does not accept
        ' values outside of: 120 becomes 100 and -5 becomes 0.
        pbProgress.Value = Math.Max(0, Math.Min(100, moProgress.ProgressPercent))
        lblMessage.Text = moProgress.Message
        ' Refresh paints the new state at once instead of waiting for the next paint message.
        Refresh()
    End Sub

    ''' <summary>Closes the splash once the user is logged in (or the about box is done).</summary>
    Public Sub HideAfterLogin()
        ' Setting the WithEvents field to Nothing detaches Changed before the window closes.
        Progress = Nothing
        Close()
        ' A newer splash registered in the meantime stays in moInstance.
        If moInstance Is Me Then moInstance = Nothing
    End Sub

    Public Shared Sub HideSplash()
        ' Does nothing when no splash is registered.
        moInstance?.HideAfterLogin()
    End Sub

    Private Sub InitializeComponent()
        Me.pbIcon = New PictureBox()
        Me.lblSoftware = New Label()
        Me.lblVersion = New Label()
        Me.lblMessage = New Label()
        Me.pbProgress = New ProgressBar()
        CType(Me.pbIcon, ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbIcon
        '
        Me.pbIcon.Location = New Point(20, 20)
        Me.pbIcon.Name = "pbIcon"
        Me.pbIcon.Size = New Size(48, 48)
        Me.pbIcon.SizeMode = PictureBoxSizeMode.Zoom
        '
        'lblSoftware
        '
        Me.lblSoftware.Font = New Font(Me.Font.FontFamily, 18.0F, FontStyle.Bold)
        Me.lblSoftware.Location = New Point(80, 20)
        Me.lblSoftware.Name = "lblSoftware"
        Me.lblSoftware.Size = New Size(300, 34)
        '
        'lblVersion
        '
        Me.lblVersion.Location = New Point(82, 58)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New Size(300, 34)
        '
        'lblMessage
        '
        Me.lblMessage.Location = New Point(20, 110)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New Size(360, 17)
        '
        'pbProgress
        '
        Me.pbProgress.Location = New Point(20, 132)
        Me.pbProgress.Name = "pbProgress"
        Me.pbProgress.Size = New Size(360, 12)
        '
        'frmSplash
        '
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = SystemColors.Window
        Me.ClientSize = New Size(400, 160)
        Me.Controls.Add(Me.pbIcon)
        Me.Controls.Add(Me.lblSoftware)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.pbProgress)
        Me.FormBorderStyle = FormBorderStyle.None
        Me.Name = "frmSplash"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        CType(Me.pbIcon, ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
    End Sub
End Class
