' A 16×16 Windows Forms control that shows the result of a data check as an icon with a balloon
' tooltip on a custom form. Validate runs the built-in validator for the configured type, unless
' that type is custom script. It then raises ValidateControlData so handlers can fill or change
' the result by reference. Last, it assigns ValidationResult, whose setter creates the icon and
' tooltip on first use and picks the image and tooltip icon by result level. StartDeferredValidate
' arms a 900 ms timer whose tick runs Validate once, and each Validate stops any pending timer
' first.
Imports System.ComponentModel

Public Class ucCustomFormValidationResult
    Inherits Control
    Implements ICustomFormControl, ICustomFormValidatingControl

    Public ToolTipText As String

    Public Event ValidateControlData(ByVal sender As Object, ByRef result As clControlValidatorResult)

    ''' <summary>
    ''' Holds the name behind ControlName, so renaming through either path changes the same value.
    ''' </summary>
    Private moExtension As New clCustomFormControlExtension(Me)
    Private moIcon As ucMimevelPictureBox
    Private moToolTip As ToolTip

    Public Sub New()
        Me.Width = 16
        Me.Height = 16
        Me.BackColor = Color.Empty
    End Sub
    ''' <summary>
    ''' DesignMode is read from the site, so the design-mode colour is applied again once the site
    ''' is set.
    ''' </summary>
    Overrides Property Site As ISite
        Get
            Return MyBase.Site
        End Get
        Set(value As ISite)
            MyBase.Site = value
            Me.SetDesignModeAppearance()
        End Set
    End Property

    ''' <summary>
    ''' Reapplies the colour after the window exists, covering controls whose site was set before
    ''' the handle was created.
    ''' </summary>
    Protected Overrides Sub CreateHandle()
        MyBase.CreateHandle()
        Me.SetDesignModeAppearance()
    End Sub

    Public Sub SetDesignModeAppearance()
        If Me.DesignMode Then
            Me.BackColor = Color.Red
        Else
            Me.BackColor = Color.Empty
        End If
    End Sub


#Region "Interface Implementations"
    Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
        Get
            Return moExtension
        End Get
    End Property
    ''' <summary>
    ''' Always returns Nothing and ignores writes, because this control only displays a result and
    ''' holds no form data.
    ''' </summary>
    Public Property Data As Object Implements ICustomFormControl.Data
        Get
            Return Nothing
        End Get
        Set(value As Object)
        End Set
    End Property
    ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
        Get
            Return "validation"
        End Get
    End Property
    Property ControlName As String Implements ICustomFormControl.ControlName
        Get
            Return Extension.Name
        End Get
        Set(value As String)
            Extension.Name = value
        End Set
    End Property
#End Region


    Private WithEvents mValidateTimer As Timer

    ''' <summary>
    ''' With the default custom-script type, the parameterless Validate skips the built-in
    ''' validator, and the result comes only from ValidateControlData handlers.
    ''' </summary>
    Private mbValidate As clControlValidatorType = clControlValidatorType.enCustomScript
    Public Property ValidatorType As clControlValidatorType Implements ICustomFormValidatingControl.ValidatorType
        Get
            Return mbValidate
        End Get
        Set(value As clControlValidatorType)
            mbValidate = value
        End Set
    End Property
    Public Property ValidatorRegEx As String Implements ICustomFormValidatingControl.ValidatorRegEx
    Public Property ValidatorErrorMessage As String Implements ICustomFormValidatingControl.ValidatorErrorMessage
    Public Property ValidationErrorPreventsSave As mdTypes.enOnOffDefault = mdTypes.enOnOffDefault.Default Implements ICustomFormValidatingControl.ValidationErrorPreventsSave

    Private mValidationResult As clControlValidatorResult = Nothing
    <DefaultValue(CStr(Nothing))>
    Public Property ValidationResult As clControlValidatorResult
        Get
            Return mValidationResult
        End Get
        Set(value As clControlValidatorResult)
            mValidationResult = value
            ' Nothing clears the display. The tooltip is hidden only once a window handle exists.
            If value Is Nothing Then
                If moIcon IsNot Nothing Then moIcon.Visible = False
                If moToolTip IsNot Nothing Then
                    If Me.IsHandleCreated Then
                        moToolTip.Hide(Me)
                    End If
                End If
            Else
                ' The icon and tooltip are created the first time a non-Nothing result arrives,
                ' detected by the empty child list. The unguarded uses of moIcon and moToolTip
                ' below rely on this.
                If Me.Controls.Count = 0 Then
                    moIcon = New ucMimevelPictureBox
                    moIcon.Height = Me.Height
                    moIcon.Left = 0
                    moIcon.Visible = False
                    Me.Controls.Add(moIcon)
                    moToolTip = New ToolTip
                    moToolTip.IsBalloon = True
                    moToolTip.ShowAlways = True
                    moToolTip.UseAnimation = True
                    moToolTip.ToolTipTitle = "Datenüberprüfung"
                End If
                ' enNotChecked hides the icon. enOK shows a grey tick only when it carries a
                ' message. enInfo, enWarn and enError always show their icon and choose the
                ' matching balloon icon.
                Select Case value.Result
                    Case clControlValidatorResult.enValidationResult.enNotChecked
                        moIcon.Visible = False
                        SetToolTipIcon(ToolTipIcon.Info)
                    Case clControlValidatorResult.enValidationResult.enOK
                        moIcon.Image = mimevel.res.Instances.Image("ok_grey_16")
                        If String.IsNullOrEmpty(value.Message) Then
                            moIcon.Visible = False
                            If moToolTip IsNot Nothing Then
                                If Me.IsHandleCreated Then
                                    moToolTip.Hide(Me)
                                End If
                            End If
                        Else
                            moIcon.Visible = True
                        End If
                        SetToolTipIcon(ToolTipIcon.Info)
                    Case clControlValidatorResult.enValidationResult.enInfo
                        moIcon.Image = mimevel.res.Instances.Image("info_16")
                        moIcon.Visible = True
                        SetToolTipIcon(ToolTipIcon.Info)
                    Case clControlValidatorResult.enValidationResult.enWarn
                        moIcon.Image = mimevel.res.Instances.Image("warning_16")
                        moIcon.Visible = True
                        SetToolTipIcon(ToolTipIcon.Warning)
                    Case clControlValidatorResult.enValidationResult.enError
                        moIcon.Image = mimevel.res.Instances.Image("error_16")
                        moIcon.Visible = True
                        SetToolTipIcon(ToolTipIcon.Error)
                End Select
                ' Attaches the message to the icon as hover text, so it stays readable after the
                ' balloon closes.
                moToolTip.SetToolTip(moIcon, value.Message)
                If String.IsNullOrEmpty(value.Message) Then
                    If moToolTip.Active Then moToolTip.Hide(moIcon)
                Else
                    moToolTip.Show(value.Message, moIcon, 8, 8, 1000)
                    ' The balloon opens 8 px right and below the icon's corner and stays for
                    ' Duration milliseconds, which defaults to 2000.
                    moToolTip.Show(value.Message, moIcon, 8, 8, Me.Duration)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The tooltip icon changes only while the control has a handle and is visible. Otherwise the
    ''' previous icon stays.
    ''' </summary>
    Private Sub SetToolTipIcon(oIcon As ToolTipIcon)
        If Me.IsHandleCreated Then
            If Me.Visible Then
                moToolTip.ToolTipIcon = oIcon
            End If
        End If
    End Sub

    ''' <summary>
    ''' Time in milliseconds that the balloon stays open after a new result with a message is set.
    ''' </summary>
    <DefaultValue(2000)>
    Public Property Duration As Integer = 2000

    Public Sub Validate() Implements ICustomFormValidatingControl.Validate
        If mValidateTimer IsNot Nothing Then mValidateTimer.Stop()
        Dim oValidationResult As New clControlValidatorResult
        If Me.ValidatorType <> clControlValidatorType.enCustomScript Then
            clControlValidator.Validate(Me, Me.ValidatorType, Me.ValidatorRegEx, Me.ValidatorErrorMessage, oValidationResult)
        End If
        RaiseEvent ValidateControlData(Me, oValidationResult)
        Me.ValidationResult = oValidationResult
    End Sub

    ''' <summary>
    ''' Validates again before answering. Returns Nothing for enOK or a missing result. For
    ''' enNotChecked, enInfo, enWarn and enError it returns the message, so enWarn with "x" gives
    ''' "x".
    ''' </summary>
    Public Function GetValidationError() As String Implements ICustomFormValidatingControl.GetValidationError
        Me.Validate()
        If Me.ValidationResult Is Nothing OrElse Me.ValidationResult.Result = clControlValidatorResult.enValidationResult.enOK Then
            Return Nothing
        End If
        Return Me.ValidationResult.Message
    End Function

    ''' <summary>
    ''' Checks another control's data and raises the event with that control as sender. The built-in
    ''' validator runs here even when the type is custom script.
    ''' </summary>
    Public Sub Validate(oControl As System.Windows.Forms.Control)
        If mValidateTimer IsNot Nothing Then mValidateTimer.Stop()
        Dim oValidationResult As New clControlValidatorResult
        clControlValidator.Validate(oControl, Me.ValidatorType, Me.ValidatorRegEx, Me.ValidatorErrorMessage, oValidationResult)
        RaiseEvent ValidateControlData(oControl, oValidationResult)
        Me.ValidationResult = oValidationResult
    End Sub

    ''' <summary>
    ''' Assigning a new timer to the WithEvents field detaches the old timer's Tick handler. So
    ''' calls made less than 900 ms apart validate only once, 900 ms after the last call.
    ''' </summary>
    Public Sub StartDeferredValidate()
        Me.mValidateTimer = New Timer
        Me.mValidateTimer.Interval = 900
        Me.mValidateTimer.Stop()
        Me.mValidateTimer.Start()
    End Sub

    Public Sub SetFocus() Implements ICustomFormControl.SetFocus
    End Sub

    ''' <summary>
    ''' Stops the timer so each deferred request validates exactly once.
    ''' </summary>
    Private Sub mValidateTimer_Tick(sender As Object, e As EventArgs) Handles mValidateTimer.Tick
        Me.mValidateTimer.Stop()
        Me.Validate()
    End Sub

End Class
