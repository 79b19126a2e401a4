' Builds a modal parameter dialog at runtime, either from the interactive parameters that
' clExpressionHelper finds in an SQL string or from a sequence of Ask* calls. Each Add* method
' stacks a label and an input control at the running offset mnY and names the input "val" plus a
' numeric id. Each label can widen mnMaxLabelWidth, and FinishLayout must run before the dialog is
' shown so that every input lines up behind the widest label and the OK/Cancel buttons are placed.
' After the dialog closes, the "val" controls are read back by their id suffix: ShowAndProcessSQL
' substitutes them into @@name@@ markers, and AskValues inserts them into a list. Also defined
' here are ICustomFormControl wrappers for a date navigator and a radio button, plus a
' theme-painted radio button.
Imports mimevel.common.Exceptions

Public Class frmParameter
	Inherits frmManagedForm


	''' <summary>
	''' Supplies the ReportParamCache that the private ProcessSQL reads and fills, and is told when
	''' the user cancels.
	''' </summary>
	Private moVBA As clVBA
	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		mdLocalizer.TranslateControl(Me)
	End Sub

	Protected Overrides Sub OnShown(e As EventArgs)
		MyBase.OnShown(e)
		BringToFront()
	End Sub

	''' <summary>
	''' Uses the caller's clVBA, so its report parameter cache is shared with that caller;
	''' Initialized is set only after the title and box settings are applied.
	''' </summary>
	Public Sub New(oDataBlock As clDataBlock, oVBA As clVBA, strTitle As String)
		MyBase.New(oDataBlock, True)
		moVBA = oVBA
		Me.Name = "frmAbfrageParameterDialog"
		SetTitle(strTitle)
		Me.MinimizeBox = False
		Me.MaximizeBox = False
		Initialized = True
	End Sub


	''' <summary>
	''' Creates its own clVBA, so the parameter cache belongs to this dialog alone.
	''' </summary>
	Public Sub New(oDataBlock As clDataBlock, strTitle As String)
		MyBase.New(oDataBlock, True)
		moVBA = New clVBA(oDataBlock, "frmParameter")
		Me.Name = "frmParameter"
		SetTitle(strTitle)
		Me.MinimizeBox = False
		Me.MaximizeBox = False
		Initialized = True
	End Sub


	''' <summary>
	''' Order matters: ProcessSQL builds the controls and stores the function names in
	''' marrFunctions, FinishLayout sizes the form, and the dialog is shown only if some parameter
	''' was interactive. Otherwise oResult stays DialogResult.None and the controls' defaults are
	''' substituted directly.
	''' </summary>
	Public Function ShowAndProcessSQL(ByRef strSQL As String, Optional bNonInteractive As Boolean = False, Optional ParentWindow As clFormWrapper = Nothing) As DialogResult
		' Layout suspension nests: ProcessSQL's own ResumeLayout balances its inner SuspendLayout,
		' and FinishLayout's ResumeLayout(False) balances this one.
		SuspendLayout()
		ProcessSQL(strSQL, bNonInteractive)
		FinishLayout()
		Dim oResult As DialogResult = 0
		If mbShowDialog Then
			' Centers on screen when there is no parent, or when the parent has to be reached
			' through Invoke from another thread.
			If ParentWindow Is Nothing OrElse ParentWindow.InvokeRequired Then
				Me.CenterToScreen()
			End If
			frmIndeterminatedProgress.BeginModal()
			oResult = Me.ShowDialog(ParentWindow)
			frmIndeterminatedProgress.EndModal()
			' On Cancel the cancel is recorded in the cache and the method returns before
			' substitution, so strSQL keeps the helper's output with its markers still in place.
			If oResult = DialogResult.Cancel Then
				moVBA.SetUserCanceledToReportParametersCache()
				Return oResult
			End If
		End If
		strSQL = ProcessSQL(marrFunctions, strSQL, oResult)
		Return oResult
	End Function


	''' <summary>
	''' Parsing is delegated to clExpressionHelper, whose SQL replaces strSQL. mbShowDialog is
	''' OR-ed, so once a call finds an interactive parameter it stays set. Each parameter's ID
	''' becomes the "val" suffix and later indexes marrFunctions. Nothing entries and unknown
	''' ControlType values add no control. The result is always OK.
	''' </summary>
	Public Function ProcessSQL(ByRef strSQL As String, Optional bNonInteractive As Boolean = False) As DialogResult
		SuspendLayout()
		Dim oExpressionHelperResult As clExpressionHelper.clExpressionHelperResult = clExpressionHelper.ProcessSQL(moVBA, strSQL, bNonInteractive)
		strSQL = oExpressionHelperResult.SQL
		marrFunctions = oExpressionHelperResult.Functions
		mbShowDialog = mbShowDialog OrElse oExpressionHelperResult.Interactive
		For Each oInteractiveParameter In oExpressionHelperResult.InteractiveParameters
			If oInteractiveParameter IsNot Nothing Then
				Select Case oInteractiveParameter.ControlType
					Case "TextBox"
						AddControl(oInteractiveParameter.ID, oInteractiveParameter.Default,
								   oInteractiveParameter.DataType, oInteractiveParameter.Message, oInteractiveParameter.Key, False)
					Case "ComboBox"
						AddComboBoxControl(oInteractiveParameter.ID, "", oInteractiveParameter.Default, oInteractiveParameter.Message,
										   oInteractiveParameter.ListTag, oInteractiveParameter.Key)
					Case "SearchBox"
						AddSearchBoxControl(oInteractiveParameter.ID, "", oInteractiveParameter.Default, oInteractiveParameter.Message,
											oInteractiveParameter.ListTag, oInteractiveParameter.Key)
				End Select
			End If
		Next
		ResumeLayout(True)
		Return DialogResult.OK
	End Function

	Private Function ProcessSQL(strFunctions() As String, ByVal strSQL As String, oResult As DialogResult) As String
		For Each oControl As Control In Controls
			If oControl.Name.StartsWith("val") Then
				If TypeOf oControl Is ICustomFormControl Then
					Dim nParam As Integer = MakeInt(oControl.Name.Substring(3))
					Dim oData = CType(oControl, ICustomFormControl).Data

					Dim strKey As String = String.Empty
					If oResult = DialogResult.Cancel Then
						' clear the value if a dialog was canceled
						' (only defaults should be used)
						oData = Nothing
					End If
					' The Add* methods store the parameter key in ToolTipText, so the key is read
					' back from there for each supported control type.
					If TypeOf oControl Is ucCustomFormTextBox Then
						strKey = CType(oControl, ucCustomFormTextBox).ToolTipText
					ElseIf TypeOf oControl Is ucCustomFormDateField Then
						strKey = CType(oControl, ucCustomFormDateField).ToolTipText
					ElseIf TypeOf oControl Is ucCustomFormCheckBox Then
						strKey = CType(oControl, ucCustomFormCheckBox).ToolTipText
					ElseIf TypeOf oControl Is ucCustomFormComboBox Then
						strKey = CType(oControl, ucCustomFormComboBox).ToolTipText
					ElseIf TypeOf oControl Is ucSearchBox Then
						strKey = CType(oControl, ucSearchBox).ToolTipText
					End If

					' For a key such as "ParamInputBox:12:x", the text between the first and
					' second colon ("12") is read as a table number. When it is greater than 0,
					' the value is turned into an equals clause through GetSQLPart.
					If strKey.StartsWith("ParamInputBox") Then
						Dim strTemp As String = ExtensionMethods.Left(strKey.Substring(strKey.IndexOf(":"c) + 1), strKey.Substring(strKey.IndexOf(":"c) + 1).IndexOf(":"c))
						Dim nTempTable As Integer = MakeInt(strTemp)
						If nTempTable > 0 Then
							oData = clDataEngine.GetSQLPart("", oData, True, enClause_Operator.Clause_Equals, nTempTable)
						End If
					End If

					' A key already in the cache takes the cached value instead of the entered
					' one; a new key is added with the current value. So the first value seen for
					' a key is reused afterwards.
					If moVBA.ReportParamCache IsNot Nothing AndAlso moVBA.ReportParamCache.ContainsKey(strKey, "") Then
						oData = moVBA.ReportParamCache.Item(strKey, Nothing)
					End If
					If moVBA.ReportParamCache IsNot Nothing AndAlso moVBA.ReportParamCache.ContainsKey(strKey, "") = False Then
						moVBA.ReportParamCache.Add(strKey, "", MakeText(oData))
					End If
					' The marker match ignores case, and the value is trimmed before insertion.
					strSQL = Replace(strSQL, "@@" & strFunctions(nParam) & "@@", Trim(oData), StringComparison.InvariantCultureIgnoreCase)
				End If
			End If
		Next
		Return strSQL
	End Function

	''' <summary>
	''' Returns the arguments array as passed.
	''' </summary>
	<Obsolete("Use ReportParameterCache.MakeParameterArray instead")>
	Public Shared Function GetParams(ParamArray arrParams() As Object)
		Return arrParams
	End Function

	''' <summary>
	''' Left empty so the base implementation does not run; the size comes from FinishLayout
	''' instead.
	''' </summary>
	Public Overrides Sub OnLoadSizeAndPos()
	End Sub

	Private Const cnLineSpacing = 4
	Private Const cnHorizontalBorderMargin = 6
	Private Const cnLabelLeft = 6
	Private Const cnLabelControlSpacing = 12

	''' <summary>
	''' Not a constant despite its prefix: FinishLayout raises it to the widest "val" control, and
	''' that width feeds into ClientSize.
	''' </summary>
	Private cnControlWidth As Integer = 170
	Private Const cnControlHeight As Integer = 22
	Private Const cnLineDistance As Integer = 26
	Private Const cnOkCancelButtonsHeight As Integer = 32

	''' <summary>
	''' Top of the next row; every Add* method advances it by at least cnLineDistance.
	''' </summary>
	Private mnY As Integer = cnLineSpacing
	Private mbShowDialog As Boolean = False
	''' <summary>
	''' Starts at 91 and only grows as AddLabel measures wider labels.
	''' </summary>
	Private mnMaxLabelWidth As Integer = 91
	Private marrFunctions As String()
	''' <summary>
	''' Next id for Ask* calls; it is both the "val" suffix and the insert position used in
	''' AskValues.
	''' </summary>
	Private mnId As Integer = 0

	''' <summary>
	''' Each Ask* method adds one row with the current mnId and then increments it, so call order
	''' fixes the order of the values AskValues returns.
	''' </summary>
	Friend Sub AskText(strLabel As String, strDefaultvalue As String, bPassword As Boolean)
		AddControl(mnId, strDefaultvalue, 0, strLabel, "", bPassword)
		mnId += 1
	End Sub

	Friend Sub AskDate(strLabel As String, dDate As Date?)
		' With no date the default is Nothing, so the field starts with no text.
		AddControl(mnId, dDate?.ToShortDateString(), enFieldType.enDate, strLabel, "", False)
		mnId += 1
	End Sub

	Friend Sub AskTimeStamp(strLabel As String, dDate As Date?)
		' Date and time are joined with a space, for example "01.02.2024 13:45" in a German
		' culture; with no value the default is an empty string.
		AddControl(mnId, If(dDate.HasValue, dDate?.ToShortDateString() & " " & dDate?.ToShortTimeString(), ""), enFieldType.enTimeStamp, strLabel, "", False)
		mnId += 1
	End Sub

	Friend Sub AskInt(strLabel As String, nInt As Integer?)
		AddControl(mnId, nInt?.ToString(), enFieldType.enInt, strLabel, "", False)
		mnId += 1
	End Sub


	Friend Sub AskFloat(strLabel As String, dFloat As Double?)
		AddControl(mnId, dFloat?.ToString(), enFieldType.enFloat, strLabel, "", False)
		mnId += 1
	End Sub

	Friend Sub AskQr(strLabel As String, strQrCode As String)
		' The QR bitmap is 400 by 400 pixels, and AddPictureBoxControl sizes the picture box to
		' match.
		Dim oQr = garveLin.DMS.clBarCodeEngine.CreateQRCode(strQrCode, 400, 400)
		AddPictureBoxControl(mnId, oQr, strLabel)
		mnId += 1
	End Sub


	Friend Sub AskTrueFalse(strLabel As String, strDefaultvalue As String)
		AddControl(mnId, strDefaultvalue, 3, strLabel, "", False)
		mnId += 1
	End Sub

	Friend Sub AskOptions(strLabel As String, strDefaultvalue As String, oOptions As String(), strKey As String)
		AddComboBoxControl(mnId, "", strDefaultvalue, strLabel, oOptions, strKey)
		mnId += 1
	End Sub

	''' <summary>
	''' Throws on any other style before mnId is incremented, so the id is not consumed.
	''' </summary>
	Friend Sub AskListValue(strControlName As String, strDefaultvalue As String, strLabel As String, strListTag As String, strKey As String, oStyle As frmComboBoxBox.enStyle)
		Select Case oStyle
			Case frmComboBoxBox.enStyle.enComboBox
				AddComboBoxControl(mnId, strControlName, strDefaultvalue, strLabel, strListTag, strKey)
			Case frmComboBoxBox.enStyle.enSearchBox
				AddSearchBoxControl(mnId, strControlName, strDefaultvalue, strLabel, strListTag, strKey)
			Case Else
				Throw New MimevelException("frmParameter.AskListValuesBox Control-Style is not implemented")
		End Select
		mnId += 1
	End Sub

	Friend Sub AskListValues(strControlName As String, strDefaultvalue As String, strLabel As String, oListTag As Object, strKey As String)
		AddMultiValueBoxControl(mnId, strDefaultvalue, strLabel, oListTag, strKey)
		mnId += 1
	End Sub

	''' <summary>
	''' FinishLayout runs here, so this must be called once, after all Ask* calls. Without a parent,
	''' frmIndeterminatedProgress becomes the owner. Values are copied only on OK.
	''' </summary>
	Friend Function AskValues(parentWindow As Form, ByRef colValues As List(Of Object)) As DialogResult
		FinishLayout()
		frmIndeterminatedProgress.BeginModal()
		Dim oResult = ShowDialog(If(parentWindow, frmIndeterminatedProgress))
		frmIndeterminatedProgress.EndModal()
		If oResult = DialogResult.OK Then
			For Each oControl As Control In Controls
				If oControl.Name.StartsWith("val") Then
					If TypeOf oControl Is ICustomFormControl Then
						Dim nParam As Integer = MakeInt(oControl.Name.Substring(3))
						Dim oData = CType(oControl, ICustomFormControl).Data
						' Insert needs nParam to be no larger than the list's count. With controls
						' visited in the order they were added and an empty list, ids 0, 1, 2 land
						' at positions 0, 1, 2.
						colValues.Insert(nParam, oData)
					End If
				End If
			Next
		End If
		Return oResult
	End Function

	''' <summary>
	''' Rows placed before a wider label appeared sit too far left, so every "val" control is moved
	''' to mnMaxLabelWidth + cnLabelControlSpacing. For example, labels 91 and 140 wide put the
	''' controls at 152 and make the client width 6 + 140 + 12 + 170 = 328.
	''' </summary>
	Private Sub FinishLayout()
		For Each oControl As Control In Controls
			If oControl.Name.StartsWith("val") Then
				oControl.Left = mnMaxLabelWidth + cnLabelControlSpacing
				If oControl.Width > cnControlWidth Then
					cnControlWidth = oControl.Width
				End If
			End If
		Next
		If Controls.Count > 0 Then
			ClientSize = New Size(
				cnHorizontalBorderMargin + mnMaxLabelWidth + cnLabelControlSpacing + cnControlWidth,
				mnY + cnOkCancelButtonsHeight + cnLineSpacing)
			' The form cannot shrink below the larger of its client size and its window size.
			MinimumSize = New Size(Math.Max(ClientSize.Width, Size.Width), Math.Max(ClientSize.Height, Size.Height))
		End If

		' The buttons are added after ClientSize is set because their positions are computed from
		' it.
		AddOKCancel()
		AutoScaleDimensions = New SizeF(6.0!, 13.0!)
		AutoScaleMode = AutoScaleMode.Font
		ResumeLayout(False)
		PerformLayout()
		' Anchoring to the right as well makes text boxes stretch when the dialog is widened.
		For Each oTextBox In Controls.OfType(Of ucCustomFormTextBox)()
			oTextBox.Anchor = oTextBox.Anchor Or AnchorStyles.Right
		Next
	End Sub

	''' <summary>
	''' Cancel sits at the bottom right and OK 80 pixels to its left. The buttons' DialogResult
	''' closes the modal dialog with that result, and AcceptButton/CancelButton map Enter and Esc to
	''' them.
	''' </summary>
	Private Sub AddOKCancel()
		Dim oOkButton As New MimevelControlsButton
		oOkButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
		oOkButton.DialogResult = DialogResult.OK
		oOkButton.Text = _T("OK", Nothing)
		Dim oCancelButton As New MimevelControlsButton
		oCancelButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
		oCancelButton.DialogResult = DialogResult.Cancel
		oCancelButton.Text = _T("Abbrechen", Nothing)
		oCancelButton.Left = ClientSize.Width - cnHorizontalBorderMargin - oCancelButton.Width
		oCancelButton.Top = ClientSize.Height - cnOkCancelButtonsHeight
		oCancelButton.Size = New Size(75, 23)
		oOkButton.Left = oCancelButton.Left - 80
		oOkButton.Top = ClientSize.Height - cnOkCancelButtonsHeight
		oOkButton.Size = New Size(75, 23)
		AcceptButton = oOkButton
		CancelButton = oCancelButton
		Controls.AddRange(New Control() {oOkButton, oCancelButton})
	End Sub

	''' <summary>
	''' The label is AutoSize, so its measured width widens mnMaxLabelWidth; the returned height
	''' decides how far the row advances.
	''' </summary>
	Private Function AddLabel(strText As String, nY As Integer) As Integer
		Dim oLabel As New Label
		oLabel.AutoSize = True
		oLabel.Location = New Point(cnHorizontalBorderMargin, nY)
		oLabel.Text = strText
		Controls.Add(oLabel)
		If mnMaxLabelWidth < oLabel.Size.Width Then
			mnMaxLabelWidth = oLabel.Size.Width
		End If
		Return oLabel.Height
	End Function

	''' <summary>
	''' lType is converted with MakeInt and chooses the editor. Unmatched types get a plain text
	''' box, which is masked when bPassword is set.
	''' </summary>
	Private Sub AddControl(nID As Integer, strDefault As String, lType As Object, strMessage As String, strKey As String, bPassword As Boolean)
		Dim nLabelHeight As Integer = AddLabel(strMessage, mnY)
		Dim oControl As Control
		Select Case MakeInt(lType)
			Case enFieldType.enInt
				oControl = New ucCustomFormTextBox
				CType(oControl, ucCustomFormTextBox).ToolTipText = strKey
				CType(oControl, ucCustomFormTextBox).Format = "N0"
			Case enFieldType.enBool
				oControl = New ucCustomFormCheckBox
				CType(oControl, ucCustomFormCheckBox).ToolTipText = strKey
				CType(oControl, ucCustomFormCheckBox).Checked = MakeBool(strDefault)
			Case enFieldType.enDate
				oControl = New ucCustomFormDateField
				CType(oControl, ucCustomFormDateField).ToolTipText = strKey
			Case enFieldType.enFloat
				oControl = New ucCustomFormTextBox
				CType(oControl, ucCustomFormTextBox).ToolTipText = strKey
				CType(oControl, ucCustomFormTextBox).Format = "N6"
			Case enFieldType.enTimeStamp
				oControl = New ucCustomFormDateField
				CType(oControl, ucCustomFormDateField).WithTime = True
				CType(oControl, ucCustomFormDateField).ToolTipText = strKey
			Case Else
				oControl = New ucCustomFormTextBox
				If bPassword Then
					CType(oControl, ucCustomFormTextBox).UseSystemPasswordChar = True
				End If
				CType(oControl, ucCustomFormTextBox).ToolTipText = strKey
		End Select
		' A label taller than cnLineDistance pushes the control down so the bottoms line up: a
		' label 39 high puts the control at mnY + 13 and advances mnY by 39.
		If nLabelHeight > cnLineDistance Then
			oControl.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY + (nLabelHeight - cnLineDistance))
		Else
			oControl.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY)
		End If
		oControl.Size = New Size(cnControlWidth, cnControlHeight)
		' A check box gets its default through Checked above, not through Text.
		If MakeInt(lType) <> enFieldType.enBool Then
			oControl.Text = strDefault
		End If
		' The "val" + id name is the only link back to the parameter when values are read out.
		oControl.Name = "val" & nID
		Controls.Add(oControl)
		mnY += Math.Max(cnLineDistance, nLabelHeight)
	End Sub

	Private Sub AddComboBoxControl(nID As Integer, strControlName As String, strDefault As String, strLabel As String, oListTag As Object, strKey As String)
		Dim nLabelHeight As Integer = AddLabel(strLabel, mnY)
		Dim oComboBox As ucCustomFormComboBox = New ucCustomFormComboBox
		oComboBox.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY)
		oComboBox.Size = New Size(cnControlWidth, cnControlHeight)
		oComboBox.Name = "val" & nID
		oComboBox.ControlName = strControlName
		oComboBox.UnselectEnabled = True
		' A string array fills the items directly. Any other tag is used to requery against the
		' data block, passing row "21" only when the PR table is loaded.
		If TypeOf oListTag Is String() Then
			oComboBox.LoadWithArray(oListTag, False, Nothing)
		Else
			oComboBox.Tag = oListTag
			If DataBlock.Rows.ContainsKey(xtbl.PR.Table) Then
				oComboBox.Requery(DataBlock, DataBlock.GetRow("21", False))
			Else
				oComboBox.Requery(DataBlock, Nothing)
			End If
		End If
		oComboBox.SelectedKey = strDefault
		oComboBox.ToolTipText = strKey
		' Change is forwarded so that a dependent category control can update.
		AddHandler oComboBox.Change, AddressOf Combox_Changed
		Controls.Add(oComboBox)
		mnY += Math.Max(cnLineDistance, nLabelHeight)
	End Sub

	Private Sub AddSearchBoxControl(nID As Integer, strControlName As String, strDefault As String, strLabel As String, strTag As Object, strKey As String)
		Dim nLabelHeight As Integer = AddLabel(strLabel, mnY)
		Dim oSearchBox As ucSearchBox = New ucSearchBox
		oSearchBox.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY)
		oSearchBox.Size = New Size(cnControlWidth, cnControlHeight)
		oSearchBox.Name = "val" & nID
		oSearchBox.ControlName = strControlName
		oSearchBox.UnselectEnabled = True
		oSearchBox.Tag = MakeText(strTag)

		' The search box's query is generated from its tag text through clDataListFactory.
		Dim oDataFactory = New clDataListFactory(DataBlock, New clTagHandler(CStr(oSearchBox.Tag)),
												 DataBlock.GetRow("21", False).Identifier, oSearchBox.Name)
		oSearchBox.DataQuery = oDataFactory.SQL

		oSearchBox.SelectedKey = strDefault
		oSearchBox.ToolTipText = strKey
		AddHandler oSearchBox.Change, AddressOf SearchBox_Changed
		Controls.Add(oSearchBox)
		mnY += Math.Max(cnLineDistance, nLabelHeight)
	End Sub

	Private Sub AddMultiValueBoxControl(nID As Integer, strDefault As String, strLabel As String, oListTag As Object, strKey As String)
		Dim nLabelHeight As Integer = AddLabel(strLabel, mnY)
		Dim oMultiValueBox As New ucCustomFormMultiValueBox
		oMultiValueBox.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY)
		oMultiValueBox.Size = New Size(cnControlWidth, cnControlHeight)
		oMultiValueBox.Name = "val" & nID
		oMultiValueBox.ControlName = oMultiValueBox.Name
		oMultiValueBox.UnselectEnabled = True
		If TypeOf oListTag Is String() Then
			CType(oMultiValueBox, ucMultiValueBox).LoadWithArray(oListTag, False, Nothing)
		Else
			oMultiValueBox.Tag = oListTag
			If DataBlock.Rows.ContainsKey(xtbl.PR.Table) Then
				oMultiValueBox.Requery(DataBlock, DataBlock.GetRow("21", False))
			Else
				oMultiValueBox.Requery(DataBlock, Nothing)
			End If
		End If
		oMultiValueBox.SelectedValues = strDefault
		oMultiValueBox.ToolTipText = strKey
		Controls.Add(oMultiValueBox)

		mnY += Math.Max(cnLineDistance, nLabelHeight)
	End Sub

	''' <summary>
	''' The picture box takes the bitmap's size, and the row advances by its height plus
	''' cnLineDistance: a 400-pixel image moves mnY by 426.
	''' </summary>
	Private Sub AddPictureBoxControl(nId As Integer, oQr As Bitmap, strMessage As String)
		Dim nLabelHeight As Integer = AddLabel(strMessage, mnY)
		Dim oPictureBox As New ucCustomFormPictureBox
		oPictureBox.Image = oQr
		If nLabelHeight > cnLineDistance Then
			oPictureBox.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY + (nLabelHeight - cnLineDistance))
		Else
			oPictureBox.Location = New Point(mnMaxLabelWidth + cnLabelControlSpacing, mnY)
		End If
		oPictureBox.Size = oQr.Size
		oPictureBox.Name = "val" & nId
		Controls.Add(oPictureBox)
		mnY += Math.Max(cnLineDistance, oPictureBox.Height + cnLineDistance)
	End Sub

	''' <summary>
	''' Only when both coordinates are given is the location set; otherwise the form starts centered
	''' on screen.
	''' </summary>
	Friend Sub SetPos(nX As Integer?, nY As Integer?)
		Dim locX As Integer = 0, locY As Integer = 0
		If nX IsNot Nothing Then
			locX = CInt(nX)
		End If
		If nY IsNot Nothing Then
			locY = CInt(nY)
		End If

		If nX IsNot Nothing AndAlso nY IsNot Nothing Then
			Location = New Point(locX, locY)
		Else
			Me.StartPosition = FormStartPosition.CenterScreen
		End If
	End Sub

	Private Sub Combox_Changed(eventSender As Object)
		RaiseChangedEvent(eventSender)
	End Sub

	Private Sub SearchBox_Changed(eventSender As Object, eventArgs As EventArgs)
		RaiseChangedEvent(eventSender)
	End Sub

	Private Sub MultiValueBox_Changed(eventSender As Object, eventArgs As EventArgs)
		RaiseChangedEvent(eventSender)
	End Sub

	''' <summary>
	''' When the sender is a category filter control with a sub-category control attached, that
	''' sub-control is told its parent changed; other senders are ignored.
	''' </summary>
	Private Sub RaiseChangedEvent(eventSender As Object)
		If TypeOf eventSender Is ICategoryFilterControl Then
			CType(eventSender, ICategoryFilterControl).SubCategoryControl?.CategoryControl_Change(eventSender)
		End If
	End Sub

End Class

''' <summary>
''' Adapts the date navigator to ICustomFormControl: Data reads CurrentTerm and writes any value
''' converted to text, and the constructor switches it to term mode.
''' </summary>
Public Class ucCustomFormDateNavigator
	Inherits ucDateNavigator
	Implements ICustomFormControl

	Public Sub New()
		MyBase.New()
		RunsOnTerms = True
	End Sub


	''' <summary>
	''' Created at field initialization with the control itself; ControlName is stored on this
	''' extension.
	''' </summary>
	Private moExtension As clCustomFormControlExtension = New clCustomFormControlExtension(Me)

	Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property


	Public Property Data As Object Implements ICustomFormControl.Data
		Get
			Return CurrentTerm
		End Get
		Set
			CurrentTerm = MakeText(Value)
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "DateNavigator"
		End Get
	End Property

	Public Sub Zorder(o As Object)
		BringToFront()
	End Sub

	Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Extension.Name
		End Get
		Set(value As String)
			Extension.Name = value
		End Set
	End Property

	Public Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub
End Class

''' <summary>
''' Radio button exposed as ICustomFormControl, with Data mapped to Checked and the setter
''' converting through MakeBool.
''' </summary>
Public Class ucCustomFormRadioButton
	Inherits RadioButton
	Implements ICustomFormControl

	Public ToolTipText As String

	Private moExtension As clCustomFormControlExtension

	Public ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Property Data As Object Implements ICustomFormControl.Data
		Get
			Return Checked
		End Get
		Set(value As Object)
			Checked = MakeBool(value)
		End Set
	End Property

	Public Property Value As Boolean
		Get
			Return Checked
		End Get
		Set(value As Boolean)
			Checked = value
		End Set
	End Property

	Public Property Caption As String
		Get
			Return Me.Text
		End Get
		Set(value As String)
			Me.Text = value
		End Set
	End Property

	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "RadioButton"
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

	Public Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub

	''' <summary>
	''' Theme control styles are applied only when a non-system theme is active, matching the
	''' painting choice in OnPaint.
	''' </summary>
	Sub New()
		moExtension = New clCustomFormControlExtension(Me)
		DoubleBuffered = True
		If (clTheme.IsSystemTheme = False) Then
			Me.SetStyle(clTheme.Current.GetControlStyles(Me), True)
		End If
	End Sub

	Protected Overrides Sub OnHandleCreated(e As EventArgs)
		MyBase.OnHandleCreated(e)
	End Sub

	''' <summary>
	''' A custom theme paints the button itself; the system theme falls back to standard painting.
	''' </summary>
	Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
		If (clTheme.IsSystemTheme = False) Then
			clTheme.Current.PaintRadioButton(Me, pevent)
		Else
			MyBase.OnPaint(pevent)
		End If
	End Sub

End Class

''' <summary>
''' Radio button with the same theme-dependent painting, but without the custom-form interface.
''' </summary>
Public Class MimevelControlsRadioButton
	Inherits RadioButton

	Sub New()
		MyBase.New()
	End Sub

	Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
		If (clTheme.IsSystemTheme = False) Then
			clTheme.Current.PaintRadioButton(Me, pevent)
		Else
			MyBase.OnPaint(pevent)
		End If
	End Sub
End Class
