' Tracks the progress of a long-running operation and, when asked, shows it in a small modal
' progress window. It also lets a worker pause for a user decision and collects error and info
' texts. Callers build it with a maximum, then call Start, then report work through SetProgress,
' Increment, SetRemaining or SetCompleted, and finally call Done or Dispose. Every change raises
' Changed and related events for listeners. The state field moves from Initial to Stopped (Reset),
' then Running (Start), then Stopping (Terminate), then Stopped (Done); it is
' WaitingForUserDecision while a user action is pending. SubProgress creates child callbacks whose
' percentage fills a reserved slice of the parent's range.
Imports System.ComponentModel
Imports System.Text
Imports mimevel.common.Exceptions

Public Class clProgressCallback
    Implements IDisposable
    Implements clInetTransfer.IProgress

#Region "Members and Events"
    Private bShowAsserts As Boolean = False
    Public Event Changed()
    Public Event MessageChanged()
    Public Event ThreadsChanged()
    Public Event Finished()
    Public Event Started()
    Public Event Terminated()
    Public Event ItemStarted(oID As Object, strMessage As String)
    Public Event ItemFinished(oID As Object, strMessage As String, oError As Exception, oData As Object)
    Public Event UserInteraction(ui As clUserInteraction)
    Private mvarProgressMax As Integer
    Private mvarProgress As Integer
    ''' <summary>
    ''' Number of progress units Increment batches before it calls SetProgress; ProgressMax
    ''' recomputes it.
    ''' </summary>
    Private mvarProgressUpdateInterval As Integer
    Private mvarMessage As String
    Private mvarSubMessage As String
    Private mvarCallbackId As String
    Private mdStarttime As Date
    ''' <summary>
    ''' Smoothed total-duration estimate from the previous GetNeededTime call; zero means no
    ''' estimate yet.
    ''' </summary>
    Private mdLastTime As TimeSpan
    Private mbTerminated As Boolean
    ''' <summary>
    ''' RightNow value taken at the previous SetProgress; zero means no earlier sample, so no speed
    ''' is computed on the first call.
    ''' </summary>
    Private mlTimestamp As Integer
    Private mSpeedMSperTick As Integer

    Private Enum enProgressState
        Initial = 0
        Running = 1
        Stopping = 2
        Stopped = 3
        WaitingForUserDecision = 4
    End Enum
    Private mState As enProgressState = enProgressState.Initial
    Private mlThreads As Integer = 1
    Private moProgress As ucSpecialProgress
    ''' <summary>
    ''' Nesting depth: SubProgress sets each child to its parent's level plus one.
    ''' </summary>
    Public Level As Integer = 0
    Public EndTime As Date?
    Public Success As Boolean?

    Private moForm As frmProgressForm = Nothing
    Private moParentForm As Form = Nothing
    Private moParent As clFormWrapper = Nothing

    Public Errors As New List(Of String)
    Public Infos As New List(Of String)
#End Region


    Private Class frmProgressForm
        Inherits frmManagedForm
        Public Sub New()
            Initialized = True
            RegisterForm(Me, True)
        End Sub
    End Class

    Public Sub New(Optional nProgressMax As Integer = 1)
        mState = enProgressState.Initial
        Reset(nProgressMax)
    End Sub
    ''' <summary>
    ''' Builds the callback, opens the progress window over ParentForm and starts it at once, so the
    ''' state is Running when the constructor returns.
    ''' </summary>
    Public Sub New(nProgressMax As Integer, ParentForm As clFormWrapper)
        mState = enProgressState.Initial
        Reset(nProgressMax)
        ShowDialog(ParentForm)
        Start()
    End Sub

    ''' <summary> Prüft einen Zustand des Ablaufs, wenn bShowAsserts gesetzt ist. </summary>
    Private Shared Sub MimevelAssert(bCondition As Boolean, Optional strMessage As String = Nothing)
        Diagnostics.Debug.Assert(bCondition, strMessage)
    End Sub

    Public Sub Reset(Optional nProgressMax As Integer = 1)
        If bShowAsserts Then MimevelAssert(mState = enProgressState.Initial, Nothing)

        ' Leaves the object in Stopped, one of the two states Start accepts.
        mState = enProgressState.Stopped
        mvarProgress = 0
        ' A maximum below 1 becomes 1, so percentage math never divides by zero.
        ProgressMax = Max(1, nProgressMax)
        mdLastTime = TimeSpan.Zero
        SubMessage = ""
        MainMessage = ""
        ' Button state is set only once ShowDialog has created the progress control; before that
        ' there is nothing to reset.
        If moProgress IsNot Nothing Then
            moProgress.cmdStop.Enabled = True
            moProgress.cmdStop.Visible = False
            moProgress.cmdRun.Enabled = True
            moProgress.cmdRun.Visible = True
        End If
        mSpeedMSperTick = 0
    End Sub

    Public Property Message As String
        Get
            ' Joins main and sub message with a space, so an empty sub message leaves a trailing
            ' blank.
            Dim str = mvarMessage & " " & mvarSubMessage
            Return str
        End Get
        Set(value As String)
            ' Setting the whole message decodes the HTML apostrophe entity and clears the sub
            ' message, unlike MainMessage, which keeps it.
            mvarMessage = Replace(value, "&#039;", "'", StringComparison.InvariantCulture)
            mvarSubMessage = ""
            RaiseEvent Changed()
            RaiseEvent MessageChanged()
        End Set
    End Property
    Public Property MainMessage As String
        Get
            Dim result = mvarMessage
            Return result
        End Get
        Set(value As String)
            mvarMessage = Replace(value, "&#039;", "'", StringComparison.InvariantCulture)
            RaiseEvent Changed()
            RaiseEvent MessageChanged()
        End Set
    End Property
    Public Property SubMessage As String
        Get
            Dim result = mvarSubMessage
            Return result
        End Get
        Set(value As String)
            mvarSubMessage = Replace(value, "&#039;", "'", StringComparison.InvariantCulture)
            RaiseEvent Changed()
            RaiseEvent MessageChanged()
        End Set
    End Property
    Public Property CallbackId As String
        Get
            Dim result = mvarCallbackId
            Return result
        End Get
        Set(value As String)
            mvarCallbackId = value
        End Set
    End Property
    Public ReadOnly Property Progress As Integer
        Get
            Dim result = mvarProgress
            Return result
        End Get
    End Property
    Public ReadOnly Property SpeedMSperTick As Integer
        Get
            Return mSpeedMSperTick
        End Get
    End Property
    Public ReadOnly Property ProgressPercent As Integer
        Get
            If mvarProgressMax > 0 Then
                ' Clamped to 0..100 and converted with CInt; for example, progress 30 of 120 gives
                ' 25.
                Return CInt(Max(0.0, Min(100.0, mvarProgress / mvarProgressMax * 100.0)))
            Else
                Return 0
            End If
        End Get
    End Property

    Public Overridable Property ProgressMax As Integer
        Get
            Dim result = mvarProgressMax
            Return result
        End Get
        Set(value As Integer)
            mvarProgressMax = value
            If mvarProgressMax < 1 Then
                mvarProgressMax = 1
            End If
            If mvarProgress > mvarProgressMax Then
                mvarProgress = mvarProgressMax
            End If
            ' Listeners are updated about every 1/200 of the range; for example, a maximum of 1000
            ' gives a quotient of 5, so Increment reports every 5 units. Small ranges fall back to
            ' 1.
            mvarProgressUpdateInterval = Max(1, MakeInt(mvarProgressMax / 200.0))

            RaiseEvent Changed()
        End Set
    End Property

    Friend Sub BringToFront()
        If moForm IsNot Nothing Then
            moForm.InvokeIfRequired(Sub()
                                        moForm.BringToFront()
                                    End Sub)
        End If
    End Sub
    Public Property Threads As Integer
        Get
            Return Me.mlThreads
        End Get
        Set(value As Integer)
            mlThreads = value
            RaiseEvent ThreadsChanged()
        End Set
    End Property
    ''' <summary>
    ''' With no progress control there is no UI to disable, so the getter reports True and the
    ''' setter does nothing.
    ''' </summary>
    Public Property CanTerminate As Boolean
        Get
            If moProgress IsNot Nothing Then
                Return moProgress.CanTerminate
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If moProgress IsNot Nothing Then
                moProgress.CanTerminate = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only a process that has not been stopped may enter a user decision; ShowUserActionAsync
    ''' throws otherwise.
    ''' </summary>
    Public ReadOnly Property CanPause As Boolean
        Get
            Return mState = enProgressState.Initial OrElse mState = enProgressState.Running
        End Get
    End Property

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return mState = enProgressState.WaitingForUserDecision
        End Get
    End Property
    Public Sub SetProgress(nValue As Integer, strMessage As String)
        If bShowAsserts Then MimevelAssert(mState = enProgressState.Running OrElse mState = enProgressState.WaitingForUserDecision OrElse mState = enProgressState.Stopping, Nothing)
        If bShowAsserts Then MimevelAssert(strMessage IsNot Nothing, Nothing)

        ' Values above the maximum are clipped, but values below the current progress are accepted
        ' and move progress back.
        If nValue > mvarProgressMax Then
            nValue = mvarProgressMax
        End If
        Dim nIncrement = nValue - mvarProgress
        mvarProgress = nValue
        ' Speed is the time that passed since the previous call, as measured by RightNow, divided
        ' by the units gained. For example, 400 elapsed for 4 units gives 100. A zero increment
        ' keeps the old value so there is no division by zero.
        If mlTimestamp <> 0 AndAlso nIncrement <> 0 Then
            Me.mSpeedMSperTick = CInt((RightNow() - mlTimestamp) / nIncrement)
        End If
        mlTimestamp = RightNow()
        ' A blank message keeps the current text and only raises Changed, while a non-blank one
        ' goes through Message and also clears the sub message.
        If Trim(strMessage) <> "" Then
            Message = strMessage
        Else
            RaiseEvent Changed()
        End If
    End Sub

    ''' <summary> Übernimmt den Fortschritt eines BackgroundWorker (ProgressChanged); ein Text als UserState wird die Meldung. </summary>
    Public Sub ReportProgress(sender As Object, e As ProgressChangedEventArgs)
        SetProgress(e.ProgressPercentage, TryCast(e.UserState, String))
    End Sub

    ''' <summary>
    ''' Converts a remaining-work count into progress. With a maximum of 100, remaining 30 means 70
    ''' completed; if progress is 60, it adds 10. It never moves progress backwards.
    ''' </summary>
    Friend Sub SetRemaining(nValue As Integer)
        'in some extreme cases (de-installation) user can increment by too much
        If nValue > mvarProgressMax Then
            nValue = mvarProgressMax
        End If
        If nValue < 0 Then
            nValue = 0
        End If
        Dim nCompleted = mvarProgressMax - nValue
        If nCompleted >= mvarProgress Then
            IncrementQuick(nCompleted - mvarProgress)
        End If

    End Sub

    ''' <summary>
    ''' Returns True once Terminate has been called, so loops can use the return value to stop.
    ''' </summary>
    Public Function Increment(Optional lVal As Integer = 1, Optional strMessage As String = Nothing) As Boolean
        ' Static locals in an instance method are kept per instance; they hold units and the last
        ' message not yet passed to SetProgress.
        Static lIncrementSinceLastUpdate As Integer = 0
        Static strLastMessage As String = Nothing

        lIncrementSinceLastUpdate += lVal
        ' Flushes when the batch reaches the update interval or the message changes. VB string
        ' comparison treats Nothing and "" as equal, so IncrementQuick calls do not force a flush
        ' after an empty message.
        If lIncrementSinceLastUpdate >= mvarProgressUpdateInterval OrElse strLastMessage <> strMessage Then
            SetProgress(Progress + lIncrementSinceLastUpdate, strMessage)
            lIncrementSinceLastUpdate = 0
            strLastMessage = strMessage
        End If

        Return mState = enProgressState.Stopping
    End Function

    Public Function IncrementQuick(Optional lVal As Integer = 1) As Boolean
        Return Increment(lVal, Nothing)
    End Function

    Public ReadOnly Property StartTime As Date
        Get
            Return mdStarttime
        End Get
    End Property
    Public ReadOnly Property UserTerminated As Boolean
        Get
            Return mState = enProgressState.Stopping OrElse mbTerminated
        End Get
    End Property
    Public ReadOnly Property Running As Boolean
        Get
            Return mState = enProgressState.Running OrElse mState = enProgressState.Stopping
        End Get
    End Property
    Public ReadOnly Property WaitingForUserInteraction() As Boolean
        Get
            Return mState = enProgressState.WaitingForUserDecision
        End Get
    End Property
    ''' <summary>
    ''' Estimates the remaining time by extrapolating the elapsed time to 100% and smoothing it with
    ''' the previous estimate.
    ''' </summary>
    Public Function GetNeededTime() As TimeSpan
        Try
            Dim dNew As TimeSpan
            Dim dUsed = GetUsedTime()

            Dim completed = ProgressPercent
            If completed > 0 Then
                ' For example, 60 s used at 25% gives an extrapolated total of 240 s.
                dNew = TimeSpan.FromSeconds(dUsed.TotalSeconds * 100.0 / completed)
            Else
                dNew = dUsed
            End If

            If mdLastTime.TotalSeconds = 0 Then
                mdLastTime = dNew
            End If
            ' Weights the previous estimate twice: a new 300 s against a previous 240 s gives
            ' (300+240+240)/3 = 260 s. The first call has no previous value, so it uses the new
            ' estimate unchanged.
            dNew = TimeSpan.FromHours((dNew.TotalHours + mdLastTime.TotalHours + mdLastTime.TotalHours) / 3.0)

            mdLastTime = dNew

            ' An estimate below the time already used returns zero instead of a negative span.
            If dNew < dUsed Then
                Return New TimeSpan(0)
            Else
                Return dNew - dUsed
            End If
        Catch ex As Exception
            ' After the error is shown the function falls through and returns the default, zero,
            ' TimeSpan.
            ShowError(ex, Nothing, True)
        End Try
    End Function
    Public Function GetUsedTime() As TimeSpan
        ' An unset (default) or future start time is reset to now, so the used time is then zero.
        If mdStarttime = Nothing OrElse mdStarttime > Now Then
            mdStarttime = Now
        End If
        Return Now - mdStarttime
    End Function
    Public Sub Start()
        If bShowAsserts Then MimevelAssert(mState = enProgressState.Initial OrElse mState = enProgressState.Stopped, "")
        mState = enProgressState.Running
        mbTerminated = False
        ' The start time, end time and smoothed estimate are reset together so a restarted run
        ' does not reuse old timing.
        mdStarttime = Now
        EndTime = Nothing
        mdLastTime = TimeSpan.Zero
        RaiseEvent Started()
    End Sub

    Public Sub Done(Optional bSuccess As Boolean = True)
        If bShowAsserts Then MimevelAssert(mState <> enProgressState.Initial)
        mState = enProgressState.Stopped
        Success = bSuccess
        EndTime = Now

        ' Focus goes back to the parent before the progress window is hidden and disposed, on each
        ' form's own UI thread.
        If moParentForm IsNot Nothing Then
            moParentForm.InvokeIfRequired(Sub()
                                              moParentForm.Focus()
                                          End Sub)
        End If
        If moForm IsNot Nothing Then
            Try
                moForm.InvokeIfRequired(Sub()
                                            moForm.Visible = False
                                            moForm.Dispose()
                                        End Sub)
                ' Clearing the form reference also marks the callback as done for Dispose, which
                ' only calls Done while a form is still held.
                moForm = Nothing
            Catch ex As Exception
                SilentlyIgnoreException(ex)
            End Try
        End If

        RaiseEvent Finished()
    End Sub
    Public Sub Terminate()
        If bShowAsserts Then MimevelAssert(mState = enProgressState.Running OrElse mState = enProgressState.WaitingForUserDecision)
        ' Stopping still counts as Running and makes Increment and CancellationPending report
        ' True; the worker is expected to finish and call Done.
        mState = enProgressState.Stopping
        mbTerminated = True
        RaiseEvent Terminated()
    End Sub

    Public Sub FireItemStarted(oID As Object, strMessage As String)
        RaiseEvent ItemStarted(oID, strMessage)
    End Sub
    Public Sub FireItemFinished(oID As Object, strMessage As String, Optional oError As Exception = Nothing, Optional oData As Object = Nothing)
        RaiseEvent ItemFinished(oID, strMessage, oError, oData)
    End Sub

    ''' <summary> Das aktive Fenster der Anwendung als Elternfenster des Fortschrittsdialogs; ohne aktives Fenster Nothing.</summary>
    Public Shared Function GetActiveFormAsCallbackParent() As clFormWrapper
        Return Form.ActiveForm
    End Function

    Friend ReadOnly Property Parent As clFormWrapper
        Get
            Return moParent
        End Get
    End Property
    ''' <summary>
    ''' Stores the parent both as wrapper and as form; if called off the parent's UI thread, it
    ''' re-runs itself there and returns.
    ''' </summary>
    Public Sub ShowDialog(Optional parent As clFormWrapper = Nothing)
        moParent = parent
        moParentForm = parent
        If moParentForm IsNot Nothing AndAlso moParentForm.InvokeRequired Then
            moParentForm.Invoke(Sub()
                                    ShowDialog(moParentForm)
                                End Sub)
            Exit Sub
        End If

        moForm = New frmProgressForm()
        moForm.SuspendLayout()
        moProgress = New ucSpecialProgress(Me)
        moProgress.Dock = DockStyle.Fill
        moProgress.Name = "Progress"
        moForm.StartPosition = FormStartPosition.CenterParent 'Child --> you must let him be in the center of the parent form
        moForm.ClientSize = New Size(412, 140)
        moForm.Controls.Add(moProgress)
        If Software = enSoftware.enIxbeRen Then
            moForm.Icon = mimevel.res.Instances.Icon("eAgentur")
        ElseIf Software = enSoftware.enDalmeRia Then
            moForm.Icon = mimevel.res.Instances.Icon("dalmeRia")
        End If
        moForm.MaximizeBox = False
        moForm.MinimizeBox = False
        moForm.Name = "frmProgress"
        moForm.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        moForm.AutoScaleMode = AutoScaleMode.Font
        moForm.ResumeLayout(True)
        ' Closing the window while work runs is cancelled and turned into a termination request,
        ' so the worker can stop cleanly before Done disposes the form.
        AddHandler moForm.FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                           If Running Then
                                               e.Cancel = True
                                               Terminate()
                                           End If
                                       End Sub


        ' Without a console-only flag the window is shown relative to the parent. The parent's
        ' input is disabled either way, and Dispose re-enables it.
        If Not ConsoleOnly Then
            moForm.ShowWithPos(moParentForm)
        End If
        If moParentForm IsNot Nothing AndAlso TypeOf moParentForm Is frmManagedForm Then
            CType(moParentForm, frmManagedForm).DisableInput()
        End If

        ' Lets the new window paint before the calling code continues its work.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Re-enables the parent's input and finishes the run if Done was not called yet.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moParentForm IsNot Nothing AndAlso TypeOf moParentForm Is frmManagedForm Then
            CType(moParentForm, frmManagedForm).EnableInput()
        End If
        If moForm IsNot Nothing Then
            Done()
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Reserves nIncrement units of this callback for a child whose own range is mapped onto them.
    ''' </summary>
    Public Function SubProgress(nIncrement As Integer, Optional strMessage As String = "") As clProgressCallback
        If IsNotEmpty(strMessage) Then
            Message = strMessage
        End If

        Dim child = New clProgressCallback(1)
        child.UserActionHandler = UserActionHandler
        child.Level = Me.Level + 1
        Dim nCompleted As Integer = 0

        ' The child's whole message becomes this callback's sub message, so the main text stays
        ' unchanged.
        AddHandler child.MessageChanged, Sub()
                                             SubMessage = child.Message
                                         End Sub
        AddHandler child.Changed, Sub()
                                      SyncLock child
                                          ' Scales the child percentage to the reserved slice. For
                                          ' example, child 50% of 20 units gives 10; if 6 are
                                          ' already credited, 4 are added. Only positive steps are
                                          ' applied, so a child going back does not reduce the
                                          ' parent.
                                          Dim nToComplete As Integer = CInt(child.ProgressPercent * 0.01 * nIncrement) - nCompleted
                                          If nToComplete > 0 Then
                                              IncrementQuick(nToComplete)
                                              nCompleted += nToComplete
                                          End If
                                      End SyncLock
                                  End Sub
        AddHandler child.Finished, Sub()
                                       ' Credits whatever part of the slice is still missing when
                                       ' the child finishes, so the parent gains exactly
                                       ' nIncrement units in total.
                                       Increment(nIncrement - nCompleted)
                                   End Sub
        ' Terminating the parent also terminates each child created here.
        AddHandler Terminated, Sub()
                                   child.Terminate()
                               End Sub

        Return child
    End Function

    Friend Sub AddError(strError As String)

        LogError("clProgressCallback", strError, Nothing)

        Errors.Add(strError)
    End Sub
    Friend Sub AddException(ex As Exception)
        AddError(ex.ToString)
    End Sub
    Friend Sub AddInfo(strInfo As String)
        Infos.Add(strInfo)
    End Sub

    ''' <summary>
    ''' Lists all errors first and then all infos, one line each, using translated prefixes.
    ''' </summary>
    Public Function GetErrorMessage() As String
        Dim sb As New StringBuilder
        If Errors IsNot Nothing Then
            For Each strError In Errors
                sb.AppendLine(_TF("Fehler: {0}", strError))
            Next
        End If
        If Infos IsNot Nothing Then
            For Each strInfo In Infos
                sb.AppendLine(_TF("Info: {0}", strInfo))
            Next
        End If
        Return sb.ToString
    End Function

    Private mUserActionHandler As Func(Of clSessionInfo, clUserInteraction, DialogResult)
    Private mSession As clSessionInfo
    Public Property UserActionHandler As Func(Of clSessionInfo, clUserInteraction, DialogResult)
        Get
            Return mUserActionHandler
        End Get
        Set(value As Func(Of clSessionInfo, clUserInteraction, DialogResult))
            mUserActionHandler = value
            mSession = SessionInfo
        End Set
    End Property

    Public Function HasUserActionHandler() As Boolean
        Return UserActionHandler IsNot Nothing
    End Function
    Public Sub RaiseUserInteraction(ui As clUserInteraction)
        RaiseEvent UserInteraction(ui)
        ' The callback id follows the latest interaction, and Changed is raised only when it
        ' actually changes.
        If String.Compare(mvarCallbackId, ui.Id) <> 0 Then
            mvarCallbackId = ui.Id
            RaiseEvent Changed()
        End If
    End Sub
    Public Async Function ShowUserActionAsync(oUserAction As clUserInteraction) As Task(Of DialogResult)
        If CanPause Then
            mState = enProgressState.WaitingForUserDecision
        Else
            Throw New MimevelException("ShowUserAction invoked without running Process")
        End If
        Try
            ' The handler runs on a thread-pool thread. The state returns to Running in Finally
            ' even when the handler throws.
            Return Await Task.Run(Function() UserActionHandler(mSession, oUserAction))
        Finally
            mState = enProgressState.Running
        End Try
    End Function

#Region "IProgress"
    Public ReadOnly Property CancellationPending As Boolean Implements clInetTransfer.IProgress.CancellationPending
        Get
            Return UserTerminated
        End Get
    End Property

    Public Sub NotifyStatus(strStatus As String) Implements clInetTransfer.IProgress.NotifyStatus
        Message = strStatus
    End Sub

    ''' <summary>
    ''' Takes a cumulative completed count and passes only the change. For example, 40 then 100 adds
    ''' 40 and then 60. The last count is a per-instance static local.
    ''' </summary>
    Friend Sub SetCompleted(completed As Integer)
        Static nLastCompleted As Integer = 0
        Dim delta = completed - nLastCompleted
        If delta <> 0 Then
            IncrementQuick(delta)
            nLastCompleted = completed
        End If
    End Sub

#End Region

End Class
