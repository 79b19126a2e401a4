''' <summary>
''' Extended Button with waiting animation and tooltip (optional)
''' </summary>
Public Class ucCustomFormButton
    Inherits MimevelControlsButton
    Implements ICustomFormControl
    Implements IHasToolTipText

    ''' <summary>
    ''' Raised on a background thread by StartAsyncClick, so handlers that touch controls must
    ''' marshal back to the UI thread themselves.
    ''' </summary>
    Public Event AsyncClick(sender As Object)

    Private mstrToolTipText As String = Nothing

    Public Property ToolTipText As String Implements IHasToolTipText.ToolTipText
        Get
            Return mstrToolTipText
        End Get
        Set(value As String)
            mstrToolTipText = value
            ' Before the handle exists the tooltip cannot be registered. OnHandleCreated applies
            ' the stored text later.
            If Me.IsHandleCreated AndAlso mdTools.IsNotEmpty(mstrToolTipText) Then
                InitToolTip()
            End If
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Contains the ICustomFormControl ControlName property that identifies the 
    ''' control within the custom form that owns it
    ''' </summary>
    Public Shadows ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property

    Private moExtension As New clCustomFormControlExtension(Me)
    ''' <summary>
    ''' Animated wait image. It is non-Nothing only while an async click is running, and it is
    ''' guarded by SyncLock Me.
    ''' </summary>
    Private imgWait As Image = Nothing


    Public Property Caption As String
        Get
            Return Text
        End Get
        Set(Value As String)
            Text = Value
        End Set
    End Property


    Public Property Data() As Object Implements ICustomFormControl.Data
        Get
            Return Caption
        End Get
        Set(ByVal value As Object)
            ' Data is the caption: any assigned value is converted to text, and reading returns
            ' the current Text.
            Caption = mdTypes.MakeText(value)

        End Set
    End Property

    Public Overridable ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "CommandButton"
        End Get
    End Property


    Public Property ControlName() As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(ByVal Value As String)
            Extension.Name = Value
        End Set
    End Property


    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
        Me.Select()
    End Sub


    Public Function SetEnabled(ByVal bEnabled As Boolean) As Boolean
        ' Returns the effective state, which may differ from the argument, because Control.Enabled
        ' reads False while a parent is disabled.
        Enabled = bEnabled
        SetEnabled = Enabled
    End Function


    Public Sub StartAsyncClick()
        ' Each call starts a new thread, so the caller returns at once while the handlers run.
        Dim oThread As New Threading.Thread(Sub() StartAsyncClick_Worker())
        oThread.Start()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
    End Sub

    Private Sub StartAsyncClick_Worker()
        Try
            ' The flag is switched on the UI thread via Invoke. Its setter disables the native
            ' window and repaints, which starts the wait animation. Without a handle the flag
            ' stays unset and the click runs without animation.
            If IsHandleCreated Then Invoke(Sub() DisabledInsideClickHandler = True)
            RaiseEvent AsyncClick(Me)
        Catch e As ObjectDisposedException
            ' Disposal during the click is only logged. Other exceptions are shown to the user.
            mdLogger.LogException("ucCustomFormButton.StartAsyncClick_Worker ObjectDisposedException", e)
        Catch e As Exception
            mdTools.ShowError(e, _T("", Nothing), True)
        Finally
            ' The reset is wrapped separately so that a failing Invoke, for example on a control
            ' disposed in the meantime, is logged rather than escaping the thread.
            Try
                If IsHandleCreated Then Invoke(Sub() DisabledInsideClickHandler = False)
            Catch e As Exception
                mdLogger.LogException("ucCustomFormButton.StartAsyncClick_Worker invoking DisabledInsideClickHandler=false", e)
            End Try
        End Try

    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        ' Each paint brings the animation in line with the flag. It is started once while the flag
        ' is set, and it is stopped and disposed otherwise.
        If mbDisabledInsideClickHandler Then
            StartWaitAnimation()
        Else
            StopWaitAnimationAndDestroyImage()
        End If
        MyBase.OnPaint(pevent)
    End Sub


    'after starting we need to call ImageAnimator.Animate() that will draw the current Frame
    Protected Sub StartWaitAnimation()
        ' Once the animation is running, repeated paints leave it alone.
        If imgWait Is Nothing Then
            SyncLock Me
                imgWait = mimevel.res.Instances.Bitmap("wait", True)
                ' Animate only registers the callback. The frames themselves are drawn in
                ' ImageAnimatorCallback.
                ImageAnimator.Animate(imgWait, AddressOf ImageAnimatorCallback)
            End SyncLock
        End If
    End Sub

    Protected Sub StopWaitAnimationAndDestroyImage()
        SyncLock Me
            If imgWait IsNot Nothing Then
                ' Stopped before disposing so the callback no longer receives frame changes for a
                ' disposed image.
                ImageAnimator.StopAnimate(imgWait, AddressOf ImageAnimatorCallback)
                imgWait.Dispose()
                imgWait = Nothing
            End If
        End SyncLock
    End Sub

    Public Sub ImageAnimatorCallback(sender As Object, e As EventArgs)
        Try
            SyncLock Me
                ' Returns quietly when the control has no handle or the animation was stopped
                ' before this callback got the lock.
                If Not IsHandleCreated OrElse imgWait Is Nothing Then Return
                ImageAnimator.UpdateFrames(imgWait)
                Using g As Graphics = Me.CreateGraphics
                    ' Draws a square of side Height - 2, one pixel from the top, over what OnPaint
                    ' produced. Example: Width 100 and Height 24 give side 22 at x = (100 - 24 -
                    ' 2) \ 2 = 37.
                    g.DrawImage(imgWait,
                                                       ((Me.Width - Me.Height - 2) \ 2),
                                                       1,
                                                       Me.Height - 2, Me.Height - 2)
                End Using
            End SyncLock
        Catch ex As Exception
            mdLogger.SilentlyIgnoreException(ex)
        End Try
    End Sub


    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Stops the animation before the base disposal releases the handle.
        If imgWait IsNot Nothing Then
            StopWaitAnimationAndDestroyImage()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Protected mbDisabledInsideClickHandler As Boolean = False 'used for AsyncClick that needs to be performed in context of GUI-Thread
    Friend Property DisabledInsideClickHandler As Boolean
        Get
            Return mbDisabledInsideClickHandler
        End Get
        Set(value As Boolean)
            ' Only an actual change touches the native window.
            If mbDisabledInsideClickHandler <> value Then
                mbDisabledInsideClickHandler = value
                Dim bIsEnabled As Boolean = False
                If value Then
                    bIsEnabled = False
                Else
                    ' On release, the window is re-enabled only if the Enabled property is still
                    ' True, so a handler that set Enabled = False keeps the button disabled.
                    If MyBase.Enabled Then bIsEnabled = True
                End If
                If Not MyBase.IsDisposed Then
                    ' EnableWindow disables the native window without changing the Enabled
                    ' property or raising EnabledChanged. Invalidate and Update then repaint at
                    ' once, so OnPaint starts or stops the animation.
                    User32.EnableWindow(New System.Runtime.InteropServices.HandleRef(Me, MyBase.Handle), bIsEnabled)
                    MyBase.Invalidate(True)
                    MyBase.Update()
                End If
            End If
        End Set
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        If mdTools.IsNotEmpty(Me.ToolTipText) Then
            InitToolTip()
        End If
    End Sub

    Public Sub InitToolTip()
        ' Tooltips are managed by the enclosing ucCustomForm. If none is found, the text is only
        ' kept in the field.
        Dim oForm As ucCustomForm = mdTools.FindTopLevelAncestor(Of ucCustomForm)(Me, 100)

        If oForm IsNot Nothing Then
            oForm.SetToolTipText(Me, Me.ToolTipText, Nothing)
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        DoubleBuffered = True
        If clTheme.IsSystemTheme = False Then
            ' Under a custom theme, the theme decides extra control styles and attaches its event
            ' handlers.
            SetStyle(clTheme.Current.GetControlStyles(Me), True)
            clTheme.Current.AddEventHandlers(Me)
        End If
    End Sub

#Region "User32"
    ''' <summary>
    ''' P/Invoke wrapper for the Win32 EnableWindow call used by DisabledInsideClickHandler.
    ''' </summary>
    Public NotInheritable Class User32
        <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="EnableWindow")>
        Public Shared Function EnableWindow(hWnd As System.Runtime.InteropServices.HandleRef, enable As Boolean) As Boolean
        End Function
    End Class
#End Region

End Class
