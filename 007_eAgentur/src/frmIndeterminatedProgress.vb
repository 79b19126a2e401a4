''' <summary>
''' Small "please wait" window with a running bar, shown over a window while a long action runs.
''' Every ShowProgress/Show hands out a token; the window closes when the last token is disposed.
''' BeginModal/EndModal take it out of the way while a dialog or message box is open.
''' </summary>
Public Class frmIndeterminatedProgress
    Inherits Form

    ''' <summary>
    ''' Shared by the whole process: one window, the number of live tokens and the depth of open
    ''' modal dialogs.
    ''' </summary>
    Private Shared moWindow As frmIndeterminatedProgress
    Private Shared mnTokens As Integer = 0
    Private Shared mnModal As Integer = 0
    ''' <summary>
    ''' Token of an instance made with the parent constructor; released when that instance is
    ''' disposed.
    ''' </summary>
    Private moToken As ProgressAutoHideToken

    Friend WithEvents lblWait As Label
    Friend WithEvents pbMarquee As ProgressBar

    ''' <summary>Keeps the window open until disposed.</summary>
    Public Class ProgressAutoHideToken
        Implements IDisposable
        ''' <summary>
        ''' The flag keeps a second Dispose from counting down again.
        ''' </summary>
        Private mbDisposed As Boolean
        Private ReadOnly moOldCursor As Cursor

        Friend Sub New()
            ' The cursor in use is kept and restored on Dispose.
            moOldCursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mbDisposed Then Return
            mbDisposed = True
            Cursor.Current = moOldCursor
            mnTokens -= 1
            ' When no token is left, the window is hidden, not disposed, and is reused by the next
            ' ShowProgress.
            If mnTokens <= 0 Then Hide(Nothing)
        End Sub
    End Class

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>The window stays while this instance lives (Using New frmIndeterminatedProgress(parent)).</summary>
    Public Sub New(oParent As Control)
        Me.New()
        moToken = ShowProgress(oParent)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then moToken?.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Shared Function ShowProgress(oParent As Control) As ProgressAutoHideToken
        ' The count goes up before the console and modal checks, so tokens handed out there still
        ' balance their Dispose.
        mnTokens += 1
        Dim oToken As New ProgressAutoHideToken
        If ConsoleOnly OrElse mnModal > 0 Then Return oToken
        ' Created lazily and again after it was disposed.
        If moWindow Is Nothing OrElse moWindow.IsDisposed Then moWindow = New frmIndeterminatedProgress()
        Dim oForm = If(TryCast(oParent, Form), oParent?.FindForm())
        If oForm IsNot Nothing AndAlso oForm.Visible Then
            moWindow.StartPosition = FormStartPosition.Manual
            ' Centred over the parent form: with Left 100, Width 600 and a window 250 wide, the
            ' window's Left is 100 + (600 − 250) \ 2 = 275.
            moWindow.Location = New Point(oForm.Left + (oForm.Width - moWindow.Width) \ 2, oForm.Top + (oForm.Height - moWindow.Height) \ 2)
        End If
        ' Cast to Form so the instance Show is called, not the shared Show declared here.
        If Not moWindow.Visible Then DirectCast(moWindow, Form).Show()
        moWindow.Refresh()
        Return oToken
    End Function

    Public Shared Shadows Function Show() As ProgressAutoHideToken
        Return ShowProgress(Nothing)
    End Function

    Public Shared Shadows Function Show(oParent As Control) As ProgressAutoHideToken
        Return ShowProgress(oParent)
    End Function

    Public Shared Shadows Sub Hide(oParent As Control)
        If moWindow IsNot Nothing AndAlso Not moWindow.IsDisposed Then DirectCast(moWindow, Form).Hide()
    End Sub

    Public Shared Sub BeginModal()
        mnModal += 1
        ' Nested dialogs add up; each BeginModal needs its own EndModal.
        Hide(Nothing)
    End Sub

    Public Shared Sub EndModal()
        mnModal -= 1
        ' Shown again only when no modal dialog is left open and tokens are still alive.
        If mnModal <= 0 AndAlso mnTokens > 0 AndAlso moWindow IsNot Nothing AndAlso Not moWindow.IsDisposed Then DirectCast(moWindow, Form).Show()
    End Sub

    Public Shared Function ShowMessageBox(oParent As IWin32Window, strText As String, strCaption As String, eButtons As MessageBoxButtons, eIcon As MessageBoxIcon, eDefaultButton As MessageBoxDefaultButton) As DialogResult
        BeginModal()
        Try
            Return MessageBox.Show(oParent, strText, strCaption, eButtons, eIcon, eDefaultButton)
        Finally
            EndModal()
        End Try
    End Function

    Private Sub InitializeComponent()
        Me.lblWait = New Label()
        Me.pbMarquee = New ProgressBar()
        Me.SuspendLayout()
        '
        'lblWait
        '
        Me.lblWait.Location = New Point(12, 10)
        Me.lblWait.Name = "lblWait"
        Me.lblWait.Size = New Size(216, 17)
        Me.lblWait.Text = "Bitte warten ..."
        '
        'pbMarquee
        '
        Me.pbMarquee.Location = New Point(12, 32)
        Me.pbMarquee.MarqueeAnimationSpeed = 30
        Me.pbMarquee.Name = "pbMarquee"
        Me.pbMarquee.Size = New Size(216, 14)
        Me.pbMarquee.Style = ProgressBarStyle.Marquee
        '
        'frmIndeterminatedProgress
        '
        Me.AutoScaleDimensions = New SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(240, 58)
        Me.Controls.Add(Me.lblWait)
        Me.Controls.Add(Me.pbMarquee)
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.Name = "frmIndeterminatedProgress"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub
End Class
