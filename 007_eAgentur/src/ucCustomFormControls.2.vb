' Supplies the custom form variants of a label, group box, date field, file viewer and
' master-detail list. Every one except the master-detail list keeps a clCustomFormControlExtension
' whose Name backs ControlName. Each maps Data onto its own value: text, enabled state, nullable
' date, file name or active row key. The group box also applies view, edit and create rights to
' its visibility and read-only state. The date field adds validation: input events restart a short
' timer, whose tick runs the configured validator and sets a status icon and balloon tooltip from
' the result, which GetValidationError later turns into a message labelled with the field name.
#If TARGET_DB <> "" Then
Imports System.ComponentModel
Imports mimevel
Imports System.Windows.Forms
Imports mimevel.einvoice
Imports mimevel.common.csharp


Public Class ucCustomFormLabel : Inherits ucCustomFormWindowlessLabel
	Implements ICustomFormControl

	Public ToolTipText As String
	Private moExtension As New clCustomFormControlExtension(Me)

	Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Property Data() As Object Implements ICustomFormControl.Data
		Get
			' Data reads the text unchanged but writes through mdTypes.MakeText, so a value of any
			' type can be assigned.
			Return Text
		End Get
		Set(ByVal Value As Object)
			Text = mdTypes.MakeText(Value)
		End Set
	End Property

	Public Property Caption() As String
		Get
			Return Me.Text
		End Get
		Set(ByVal Value As String)
			Text = Value
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "Label"
		End Get
	End Property

	Public Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Overloads Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub
End Class

Public Class ucCustomFormGroupBox : Inherits ucGroupBox
	Implements ICustomFormControlContainer

	Public ToolTipText As String
	Private moExtension As New clCustomFormControlExtension(Me)

	Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Property Data() As Object Implements ICustomFormControl.Data
		Get
			' For a frame, Data is its enabled state rather than any text, and writes go through
			' mdTypes.MakeBool.
			Return Enabled
		End Get
		Set(ByVal Value As Object)
			Enabled = mdTypes.MakeBool(Value)
		End Set
	End Property

	Public Property Caption() As String
		Get
			Return Text
		End Get
		Set(ByVal Value As String)
			' Caption is passed through mdGlobals._T before it is stored, so the getter returns
			' the processed text, not the value assigned.
			Text = mdGlobals._T(Value, Nothing)
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "Frame"
		End Get
	End Property

	''' <summary>
	''' The argument is ignored, and the frame is always brought in front of its siblings.
	''' </summary>
	Public Shadows Sub Zorder(ByVal o As Object) Implements ICustomFormControlContainer.Zorder
		BringToFront()
	End Sub

	Public Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Overloads Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub

	''' <summary>
	''' Shadows the base Visible so that a denied view right wins: setting True while
	''' RightsStateView is enDeny still hides the frame. Code that reaches the base property through
	''' a Control reference goes around this check.
	''' </summary>
	Public Overloads Property Visible As Boolean
		Get
			Return MyBase.Visible
		End Get
		Set(value As Boolean)
			If RightsStateView = clRightsManagement.enRightsState.enDeny Then
				value = False
			End If
			MyBase.Visible = value
		End Set
	End Property

	Private mRightsStateView As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enAllow

	<DefaultValue(GetType(clRightsManagement.enRightsState), "enAllow")>
	Public Property RightsStateView As clRightsManagement.enRightsState
		Get
			Return mRightsStateView
		End Get
		Set(ByVal value As clRightsManagement.enRightsState)
			' Denying view hides the frame at once, but switching back to enAllow does not show it
			' again; a later Visible assignment is needed.
			mRightsStateView = value
			If mRightsStateView = clRightsManagement.enRightsState.enDeny Then
				Visible = False
			End If
		End Set
	End Property

	Public Sub ApplyEditRights(oFillBase As clRowData)
		' With both rights allowed nothing is changed, so an earlier ReadOnly value stays.
		If RightsStateEdit = clRightsManagement.enRightsState.enAllow AndAlso RightsStateCreate = clRightsManagement.enRightsState.enAllow Then
			Return
		End If
		' A record with no creation time, or one created less than eight hours ago, follows the
		' create right; older records follow the edit right. Example: a record created 3 hours ago
		' gives Created+8h in the future, so ReadOnly is true only when RightsStateCreate is
		' enDeny.
		If Not oFillBase.Created.HasValue OrElse oFillBase.Created.Value.AddHours(8) > Now Then
			Me.ReadOnly = RightsStateCreate = clRightsManagement.enRightsState.enDeny
		Else
			Me.ReadOnly = RightsStateEdit = clRightsManagement.enRightsState.enDeny
		End If
	End Sub

	<System.ComponentModel.DefaultValue(GetType(clRightsManagement.enRightsState), "enAllow")>
	Public Property RightsStateEdit As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enAllow
	<System.ComponentModel.DefaultValue(GetType(clRightsManagement.enRightsState), "enDefault")>
	Public Property RightsStateCreate As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enAllow

	Public Overloads Sub FitContent()
		' The bounds start as an empty rectangle at the origin, so the union always includes
		' (0,0). Example: one child at Left 10, Top 5, size 100x20, with right and bottom margins
		' of 3, gives a union of 113 by 28, so ClientSize becomes 113 plus Padding.Right by 28
		' plus Padding.Bottom.
		Dim oContentBounds As Rectangle
		For Each c As Control In Controls
			oContentBounds =
					Rectangle.Union(oContentBounds,
													New Rectangle(c.Left, c.Top,
																				c.Width + c.Margin.Right,
																				c.Height + c.Margin.Bottom))
		Next
		ClientSize = New Size(oContentBounds.Right + Padding.Right,
													oContentBounds.Height + Padding.Bottom)
	End Sub


	Public Overrides Property BackColor As Color
		Get
			Return MyBase.BackColor
		End Get
		Set(value As Color)
			MyBase.BackColor = value
		End Set
	End Property
	Private Function ShouldSerializeBackColor() As Boolean
		Return BackColor.Equals(ucCustomFormGroupBox.DefaultBackColor)
	End Function
	Public Overrides Sub ResetBackColor()
		BackColor = DefaultBackColor
	End Sub

	''' <summary>
	''' The shared default reads clStyleSheet.BackColor on every access, so ResetBackColor picks up
	''' the current style sheet value.
	''' </summary>
	Public Shared ReadOnly Property DefaultBackColor() As Color
		Get
			Return clStyleSheet.BackColor
		End Get
	End Property

	Public Sub New()
		' Under the system theme the frame is double buffered and takes the style sheet color;
		' otherwise it uses the system window color.
		If clTheme.IsSystemTheme Then
			Me.DoubleBuffered = True
			Me.ResetBackColor()
		Else
			Me.BackColor = SystemColors.Window
		End If
	End Sub
End Class

Public Class ucCustomFormDateField : Inherits ucSftDate
	Implements ICustomFormControl
	Implements ICustomFormValidatingControl

	''' <summary>
	''' The value is only stored here, and it is hidden from designer serialization, so form layout
	''' code never writes it.
	''' </summary>
	Private mbAlwaysReadOnly As Boolean

	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Property AlwaysReadOnly As Boolean
		Get
			Return mbAlwaysReadOnly
		End Get
		Set(ByVal value As Boolean)
			mbAlwaysReadOnly = value
		End Set
	End Property

	Public ToolTipText As String
	Public ToolTipIcon As ToolTipIcon

	Private moExtension As New clCustomFormControlExtension(Me)
	Private moIcon As ucMimevelPictureBox 'dieses control versteckt sich im parent und wird hier selbst bekannt gemacht.
	Private moToolTip As ToolTip = Nothing
	''' <summary>
	''' Debounce timer for validation; it exists only after ValidatorType has been set to something
	''' other than enNone.
	''' </summary>
	Private WithEvents mValidateTimer As Timer
	''' <summary>
	''' Raised for enCustomScript validation. Handlers fill the passed result object, which the icon
	''' and tooltip logic then reads.
	''' </summary>
	Public Event ValidateControlData(sender As Object, ByRef result As clControlValidatorResult)

	Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Shadows Property Data() As Object Implements ICustomFormControl.Data
		Get
			' An empty field yields an empty DateTime?, which boxes to Nothing as Object. Writes
			' go through mdTypes.MakedateNullable.
			If IsEmpty Then
				Return New DateTime?
			End If
			Return DateValue
		End Get
		Set(ByVal Value As Object)
			DateValue = mdTypes.MakedateNullable(Value, Nothing)
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "DateField"
		End Get
	End Property

	'wo erfolgt die konkretisierung, was der eigentliche Name bzw. Typ des Controls ist

	Public Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Overloads Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.ActivateEditMode()
		Me.Select()
	End Sub

	Private mbValidate As clControlValidatorType = clControlValidatorType.enNone
	Public Property ValidatorType() As clControlValidatorType Implements ICustomFormValidatingControl.ValidatorType
		Get
			Return mbValidate
		End Get
		Set(ByVal value As clControlValidatorType)
			mbValidate = value
			' Each assignment other than enNone builds a new icon, timer and tooltip setup;
			' assigning enNone leaves the earlier ones in place.
			If value <> clControlValidatorType.enNone Then
				moIcon = New ucMimevelPictureBox
				' The icon is a square as high as the field, placed left of the date picker with a
				' 3 pixel gap. Example: a 200x20 field with a 20 pixel wide picker puts a 20x20
				' icon at Left 157.
				moIcon.Height = Height
				moIcon.Width = moIcon.Height
				moIcon.Left = Width - (moIcon.Width + moDatePicker.Width + 3)
				moIcon.Visible = False

				'damit bei Readonly die falschen Icons überschrieben werden
				AddHandler moIcon.Invalidated, AddressOf OnMoIconInvalidated

				'da wir ohne Parent verwendung finden, wird das Control dem Parent im Form-Initialiserer hinzugefügt.
				Controls.Add(moIcon)

				mValidateTimer = New Timer()
				' Stop clears Enabled again, so the timer stays idle until StartValidation starts
				' it on input.
				mValidateTimer.Enabled = Not DesignMode
				mValidateTimer.Interval = 900
				mValidateTimer.Stop()

				InitToolTip(mdGlobals._T("", Nothing), If(DesignMode, ToolTipIcon.Info, ToolTipIcon.None))
				' In the designer the info icon is shown at once, without any validation run.
				If (DesignMode) Then
					moIcon.Image = mimevel.res.Instances.Image("info_16")
					moIcon.Visible = True
				End If
			End If
		End Set
	End Property

	Public Property ValidatorRegEx() As String Implements ICustomFormValidatingControl.ValidatorRegEx
	Public Property ValidatorErrorMessage() As String Implements ICustomFormValidatingControl.ValidatorErrorMessage

	''' <summary>
	''' Steuerclass, welche die Daten des Validierung Controls wie Erröterungen und Fehlermeldungen beinhaltet.
	''' </summary>
	''' <returns></returns>
	Friend ReadOnly Property ValidationResult As clControlValidatorResult
		Get
			Return moValidationResult
		End Get
	End Property

	' wird zyklisch aufgerufen um zu prüfen ob daten änderungen stattgefunden haben
	Public Sub Validate() Implements ICustomFormValidatingControl.Validate
		Validate(True)
	End Sub

	Public Function GetValidationError() As String Implements ICustomFormValidatingControl.GetValidationError
		Dim strField As String
		' A full validation runs first, so the returned text reflects the current value.
		Validate(False)
		' wir zeigen keine Meldung an, wenn es noch OK ist, oder wir noch gar nicht geprüft haben
		If moValidationResult Is Nothing OrElse (moValidationResult.Result = clControlValidatorResult.enValidationResult.enOK Or _
			moValidationResult.Result = clControlValidatorResult.enValidationResult.enNotChecked) Then
			Return Nothing
		End If
		' Feldnamen holen, wenn er verfügbar ist
		Dim sRet As String = moValidationResult.Message
		' Without a set tag no message is returned, even when the value is invalid. With a tag
		' found in FieldMap, its header is prefixed: header Start and message invalid give Start:
		' invalid.
		strField = Extension.TagHandler("set")
		If mdTools.IsEmpty(strField) Then
			Return Nothing
		End If
		If mdGlobals.FieldMap.ContainsKey(strField) Then
			sRet = mdGlobals.FieldMap(strField).FriendlyHeader & ": " & sRet
		End If
		Return sRet
	End Function

	Public Property ValidationErrorPreventsSave As mdTypes.enOnOffDefault = mdTypes.enOnOffDefault.Default Implements ICustomFormValidatingControl.ValidationErrorPreventsSave

	''' <summary>
	''' A single result object reused across runs: validators write into it, the icon and tooltip
	''' logic reads it, and GetValidationError reports it.
	''' </summary>
	Private moValidationResult As New clControlValidatorResult


	' wird zyklisch aufgerufen um zu prüfen ob daten änderungen stattgefunden haben
	Public Sub Validate(ByVal lostFocus As Boolean)

		If mValidateTimer IsNot Nothing Then
			' Stopping the timer first keeps a pending tick from running the same validation again
			' right afterwards.
			mValidateTimer.Stop()
		End If
		' A disabled field counts as valid. The jump skips the validators and the icon updates, so
		' the icon keeps its previous state while the tooltip text is still refreshed.
		If Not Enabled Then
			moValidationResult.Result = clControlValidatorResult.enValidationResult.enOK
			GoTo skip
		End If
		Select Case ValidatorType
			Case clControlValidatorType.enNone
				' With no validator nothing is touched, which matters because the icon and tooltip
				' are not created in that case.
				Return

			Case clControlValidatorType.enCustomScript
				'esm.cplus.custom.script
				RaiseEvent ValidateControlData(Me, moValidationResult)

			Case clControlValidatorType.enEMail, clControlValidatorType.enIBAN, clControlValidatorType.enNotEmpty,
				clControlValidatorType.enGIIN, clControlValidatorType.enPhoneNumber, clControlValidatorType.enRegExp,
				clControlValidatorType.enLEI, clControlValidatorType.enISIN, clControlValidatorType.enWKN,
				clControlValidatorType.enFSAK, clControlValidatorType.enBBK
				'prüft nach den einstellungen der Eigenschaften eine Textsammlungskontrolle.
				Try
					' Only enRegExp passes the pattern and the custom error message; the other
					' built-in types use clControlValidator's own rules. An exception from a
					' validator becomes an enError result carrying the exception message.
					If ValidatorType = clControlValidatorType.enRegExp Then
						clControlValidator.Validate(Me, ValidatorType, ValidatorRegEx, ValidatorErrorMessage, moValidationResult)
					Else
						clControlValidator.Validate(Me, ValidatorType, Nothing, Nothing, moValidationResult)
					End If
				Catch ex As Exception
					moValidationResult.Result = clControlValidatorResult.enValidationResult.enError
					moValidationResult.Message = ex.Message
				End Try
		End Select
		'setzt je nach Result verschiedene Variablen, welche noch vom aufrufenden Prozess weiterverarbeitet werden:
		' ToolTipIcon, ToolTipText und AssociateToolTip()
		Select Case moValidationResult.Result
			' Each result picks an icon and a tooltip severity. OK shows the grey check only if
			' the validator left a message, while info, warn and error always show their icon.
			Case clControlValidatorResult.enValidationResult.enNotChecked
				moIcon.Image = Nothing
				moIcon.Visible = False
				ToolTipIcon = ToolTipIcon.Info
			Case clControlValidatorResult.enValidationResult.enOK
				moIcon.Image = mimevel.res.Instances.Image("ok_grey_16")
				moIcon.Visible = mdTools.IsNotEmpty(moValidationResult.Message)
				ToolTipIcon = ToolTipIcon.Info
			Case clControlValidatorResult.enValidationResult.enInfo
				moIcon.Image = mimevel.res.Instances.Image("info_16")
				moIcon.Visible = True
				ToolTipIcon = ToolTipIcon.Info
			Case clControlValidatorResult.enValidationResult.enWarn
				moIcon.Image = mimevel.res.Instances.Image("warning_16")
				moIcon.Visible = True
				ToolTipIcon = ToolTipIcon.Warning
			Case clControlValidatorResult.enValidationResult.enError
				moIcon.Image = mimevel.res.Instances.Image("error_16")
				moIcon.Visible = True
				ToolTipIcon = ToolTipIcon.Error
		End Select
skip:
		Select Case moValidationResult.Result
			Case Else
				' Case Else covers every result. An empty message clears the tooltip text;
				' otherwise the text is set, and a one second balloon appears only if the field
				' has focus.
				If String.IsNullOrEmpty(moValidationResult.Message) Then
					ToolTipText = Nothing
				Else
					'feedback von Validation und nur wenn der Prozess (Typesubject) das Feld betrachtet. siehe dazu Condition.xml ValidationControlKey-Behandlung
					ToolTipText = moValidationResult.Message
					If Focused Then
						ShowToolTip(1000, ToolTipText)
					End If
				End If
		End Select

		' Binding the tooltip to the icon makes hovering over it show the latest message.
		If moIcon IsNot Nothing AndAlso mdTools.IsNotEmpty(ToolTipText) Then
			AssociateToolTip(moIcon)
		End If
	End Sub

	Private Sub mValidateTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mValidateTimer.Tick
		Validate(False)
	End Sub

	''' <summary>
	''' damit bei Readonly die falschen Icons überschrieben werden
	'''</summary>
	Private Sub OnMoIconInvalidated(sender As Object, e As InvalidateEventArgs)
		If moIcon IsNot Nothing AndAlso Parent IsNot Nothing Then
			' The icon's client rectangle is mapped to screen coordinates and then to the parent's
			' client coordinates. The parent repaints that area including its children, so icon
			' pixels left over the parent are redrawn.
			Dim boundsRelativeToParent As Rectangle = moIcon.ClientRectangle
			boundsRelativeToParent = moIcon.RectangleToScreen(boundsRelativeToParent)
			boundsRelativeToParent = Parent.RectangleToClient(boundsRelativeToParent)
			Parent.Invalidate(boundsRelativeToParent, True)
		End If
	End Sub


	''' <summary>
	''' Methode - Initialisiert das ToolTip
	''' Erstellt eine neue Instanz des ToolTip
	''' Eigenschaftswerte für ToolTip werden gestetzt
	''' </summary>
	''' <param name = "strTitle">Titel des ToolTip</param>
	''' <param name = "nIcon">Das Symbol, das mit der Infobatteriendarstellung verbunden wird.</param>
	Public Sub InitToolTip(ByVal strTitle As String, ByVal nIcon As System.Windows.Forms.ToolTipIcon)
		ToolTipIcon = nIcon
		' The tooltip is created once and reused, but every call resets its balloon style, title,
		' icon and delays: 100 ms to appear and 20 s until it closes.
		If (moToolTip Is Nothing) Then
			'Infobatterie anlegen und konfigurieren
			moToolTip = New ToolTip()
		End If

		moToolTip.IsBalloon = True
		moToolTip.ShowAlways = True
		moToolTip.UseAnimation = True
		moToolTip.ToolTipTitle = strTitle
		moToolTip.AutoPopDelay = 20000
		moToolTip.InitialDelay = 100
		moToolTip.ReshowDelay = 0

		moToolTip.ToolTipIcon = nIcon
	End Sub

	''' <summary>
	''' Methode - Zeiger für ToolTip TextControle
	''' </summary>
	''' <param name = "oCtrl">Objekt auf dem ein ToolTip angezeigt wird.</param>
	Public Sub AssociateToolTip(ByVal oCtrl As System.Windows.Forms.Control)
		' Passing Nothing clears every tooltip registered on this ToolTip, not just one control's.
		If Not (oCtrl Is Nothing) Then
			moToolTip.SetToolTip(oCtrl, ToolTipText)
		ElseIf Not (moToolTip Is Nothing) Then
			moToolTip.RemoveAll()
		End If
	End Sub

	''' <summary>
	''' Methode - Zeigt das Infobattarie-Fenster(ToolTip) an
	''' Infobatterie wird gezeigt
	''' Information wird angesteuert
	''' </summary>
	''' <param name = "nMilliSeconds">Anzeigezeit in Millisekunden</param>
	''' <param name = "strMessage">Fehlermeldung</param>
	Public Sub ShowToolTip(ByVal nMilliSeconds As Integer, ByVal strMessage As String)
		ToolTipText = strMessage
		' The ToolTipIcon set by Validate is copied to the tooltip before showing. The balloon is
		' anchored at 8,8 on the icon if it exists, otherwise on the field.
		If moToolTip.ToolTipIcon <> ToolTipIcon Then
			moToolTip.ToolTipIcon = ToolTipIcon
		End If

		'moToolTip.Show wird für focus benötigt
		moToolTip.Show(ToolTipText, If(moIcon, CType(Me, System.Windows.Forms.IWin32Window)), 8, 8, nMilliSeconds)
		moToolTip.Show(ToolTipText, If(moIcon, CType(Me, System.Windows.Forms.IWin32Window)), 8, 8, nMilliSeconds)
	End Sub

	Private Sub HideToolTip()
		' Only a tooltip shown on the icon is hidden, and without an icon the call does nothing.
		If moIcon Is Nothing Then
			Return
		End If

		moToolTip.Hide(moIcon)
	End Sub

	Private Sub DateField_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
		StartValidation()
	End Sub

	Protected Overrides Sub DatePicker_Changed(oValue As DateTime?)
		MyBase.DatePicker_Changed(oValue)
		StartValidation()
	End Sub

	Protected Overrides Sub DatePicker_Popup(ByRef oValue As DateTime?)
		MyBase.DatePicker_Popup(oValue)
		StartValidation()
	End Sub

	Protected Overrides Sub moDatePicker_PopupClose()
		MyBase.moDatePicker_PopupClose()
		StartValidation()
	End Sub

	Private Sub StartValidation()
		' Each input event restarts the 900 ms timer, so validation runs once input pauses.
		' Example: keys pressed 300 ms apart keep postponing it until 900 ms after the last one.
		If ValidatorType > clControlValidatorType.enNone Then
			mValidateTimer.Stop()
			mValidateTimer.Start()
		End If
	End Sub

End Class

''' <summary>
''' CustomForm Variante von ucFileViewer
''' </summary>
Public Class ucCustomFormFileViewer : Inherits DMS.ucFileViewer
	Implements ICustomFormControl

	Public ToolTipText As String
	Private moExtension As New clCustomFormControlExtension(Me)

	Public ReadOnly Property Extension() As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Shadows Property Data As Object Implements ICustomFormControl.Data
		Get
			Return MyBase.FileName
		End Get
		Set(ByVal Value As Object)
			' A Bitmap is loaded directly as an image; any other value is converted to text and
			' used as the file name.
			If TypeOf Value Is Bitmap Then
				MyBase.LoadFile(CType(Value, Bitmap))
			Else
				MyBase.FileName = mdTypes.MakeText(Value)
			End If
		End Set
	End Property

	'wird benötigt um im Befüllungsprozess herauszufinden ob man in ein Control noch schreiben darf
	Public ReadOnly Property IsEmpty As Boolean
		Get
			Return String.IsNullOrEmpty(MyBase.FileName)
		End Get
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "FileViewer"
		End Get
	End Property

	'wo erfolgt die konkretisierung, was der eigentliche Name bzw. Typ des Controls ist

	Public Shadows Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Shadows Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub

End Class

''' <summary>
''' CustomForm Variante von ucMasterDetail
''' </summary>
Public Class ucCustomFormMasterDetail : Inherits ucMasterDetail

	Public Overrides Property Data As Object
		Get
			' Data is the key of the active row, or Nothing when no row is active.
			If ActiveRow Is Nothing Then
				Return Nothing
			End If
			Return ActiveRow.Key
		End Get
		Set(Value As Object)
			' A non-string or empty value first clears the active row, and SelectRow then runs
			' with the value's text either way. Example: the integer 5 clears the active row and
			' then calls SelectRow with "5".
			If Not TypeOf Value Is String OrElse String.IsNullOrEmpty(CType(Value, String)) Then
				ActiveRow = Nothing
			End If
			SelectRow(If(Value IsNot Nothing, Value.ToString, Nothing))
		End Set
	End Property

	Public Overrides ReadOnly Property TypeName As String
		Get
			Return "MasterDetail"
		End Get
	End Property

End Class
#End If
