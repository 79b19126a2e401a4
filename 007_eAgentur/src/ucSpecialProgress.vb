''' <summary>
''' Fortschrittsanzeige zu einem clProgressCallback: Balken, Meldung, Start- und Stopp-Knopf.
''' Start meldet den Klick auf cmdRun, Stopp bricht den Ablauf ab; ItemStarted und ItemFinished
''' reichen die Ereignisse des Ablaufs weiter.
''' </summary>
Public Class ucSpecialProgress

    Public Event Start(sender As ucSpecialProgress, oProgress As clProgressCallback)
    Public Event ItemStarted(oID As Object, strMessage As String)
    Public Event ItemFinished(oID As Object, strMessage As String, oError As Exception, oData As Object)

    ''' <summary>
    ''' Declared WithEvents, so the handlers below always follow whichever callback Progress holds.
    ''' Assigning a new callback detaches the old one.
    ''' </summary>
    Private WithEvents moProgress As clProgressCallback
    Private mbCanTerminate As Boolean = True
    Private mbReadOnly As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' When a callback is passed in, the start button is hidden, since the work is driven from
    ''' outside.
    ''' </summary>
    Public Sub New(oProgress As clProgressCallback)
        Me.New()
        Progress = oProgress
        StartButtonVisible = False
    End Sub

    Public Property Progress As clProgressCallback
        Get
            Return moProgress
        End Get
        Set(value As clProgressCallback)
            moProgress = value
            UpdateDisplay()
        End Set
    End Property

    Public Property CanTerminate As Boolean
        Get
            Return mbCanTerminate
        End Get
        Set(value As Boolean)
            mbCanTerminate = value
            cmdStop.Enabled = value
        End Set
    End Property

    ''' <summary> Nur Anzeige: kein Start und kein Abbruch. </summary>
    Public Property [ReadOnly] As Boolean
        Get
            Return mbReadOnly
        End Get
        Set(value As Boolean)
            mbReadOnly = value
            cmdRun.Enabled = Not value
            ' Stop is enabled only when the control is not read-only and termination is allowed.
            cmdStop.Enabled = Not value AndAlso mbCanTerminate
        End Set
    End Property

    Public Property StartButtonVisible As Boolean
        Get
            Return cmdRun.Visible
        End Get
        Set(value As Boolean)
            cmdRun.Visible = value
        End Set
    End Property

    Private Sub UpdateDisplay()
        If InvokeRequired Then
            ' Callback events can arrive on a worker thread. BeginInvoke reruns this method on the
            ' UI thread without blocking the caller.
            BeginInvoke(New MethodInvoker(AddressOf UpdateDisplay))
            Return
        End If
        If moProgress Is Nothing Then
            pbProgress.Value = 0
            lblStatus.Text = ""
            Return
        End If
        ' The bar value is clamped to 0 to 100, so 130 shows as a full bar and -5 as an empty one,
        ' and the ProgressBar never receives an out-of-range value.
        pbProgress.Value = Math.Max(0, Math.Min(100, moProgress.ProgressPercent))
        lblStatus.Text = moProgress.Message
        ' Stop is visible only while the callback runs, and Start is disabled while it runs or
        ' while the control is read-only.
        cmdStop.Visible = moProgress.Running
        cmdRun.Enabled = Not moProgress.Running AndAlso Not mbReadOnly
    End Sub

    Private Sub moProgress_Changed() Handles moProgress.Changed, moProgress.Started, moProgress.Finished, moProgress.Terminated
        UpdateDisplay()
    End Sub

    Private Sub moProgress_ItemStarted(oID As Object, strMessage As String) Handles moProgress.ItemStarted
        RaiseEvent ItemStarted(oID, strMessage)
    End Sub

    Private Sub moProgress_ItemFinished(oID As Object, strMessage As String, oError As Exception, oData As Object) Handles moProgress.ItemFinished
        RaiseEvent ItemFinished(oID, strMessage, oError, oData)
    End Sub

    Private Sub cmdRun_Click(sender As Object, e As EventArgs) Handles cmdRun.Click
        ' Without a callback, one is created through the Progress property, so its events are
        ' wired and the display is refreshed before Start hands it to the handler.
        If moProgress Is Nothing Then Progress = New clProgressCallback(1)
        RaiseEvent Start(Me, moProgress)
    End Sub

    Private Sub cmdStop_Click(sender As Object, e As EventArgs) Handles cmdStop.Click
        ' With no callback, the click does nothing.
        moProgress?.Terminate()
    End Sub

End Class
