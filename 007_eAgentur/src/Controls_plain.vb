' Provides three WinForms pieces: a design-time editor that opens the color scheme dialog, a group
' box that builds labelled input controls at runtime from an additional-data configuration, and a
' picture box that can take ownership of the images it shows. In the group box, InitControls reads
' the definition for the table's entity and the configured group. For each item it picks a control
' through the GetControl overloads, tags it with get/set/desc/list instructions, and places it in
' columns of 24-pixel rows. Property-based items also register prefetch requests on the owning
' form. The picture box keeps one flag telling whether its current image is owned, and every
' replacement or dispose goes through DisposeOldImage first.
#Region "Imports"

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

#End Region

Public Class ColorSchemeSettingsEditor
	Inherits UITypeEditor
	''' <summary>
	''' Cached from the provider. When EditValue receives no provider, the service from an earlier
	''' call is reused.
	''' </summary>
	Private editorService As IWindowsFormsEditorService = Nothing

	''' <summary>
	''' Shows the ColorScheme form modally and returns the incoming value unchanged, so the edited
	''' property itself is never altered through this editor; any effect comes from the dialog
	''' itself.
	''' </summary>
	Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
		If provider IsNot Nothing Then
			editorService = DirectCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
		End If

		If editorService IsNot Nothing Then
			Dim form As New ColorScheme()
			editorService.ShowDialog(form)
		End If
		Return value
	End Function
	''' <summary>
	''' Modal style makes the property grid show an ellipsis button that invokes EditValue.
	''' </summary>
	Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
		Return UITypeEditorEditStyle.Modal
	End Function
	Public Overrides Function GetPaintValueSupported(context As ITypeDescriptorContext) As Boolean
		Return False
	End Function
End Class

Public Class ucCustomFormAdditionalDataBox
	Inherits ucCustomFormGroupBox
	Implements ICustomFormControlContainer

#Region " Properties "

	''' <summary>
	''' Names the configuration group. When it is empty, InitControls collapses and hides the box at
	''' runtime.
	''' </summary>
	Private _AdditionalDataGroup As String
	Public Property AdditionalDataGroup() As String
		Get
			Return _AdditionalDataGroup
		End Get
		Set(value As String)
			_AdditionalDataGroup = value
		End Set
	End Property

	Friend ReadOnly Property MainTable() As String
		Get
			Return mstrMainTable
		End Get
	End Property
#End Region

#Region " Class Members "

	''' <summary>
	''' Set by InitControls and read back through MainTable and when the prefetch request is built.
	''' </summary>
	Private mstrMainTable As String

#End Region

#Region " Class Initialization "

	''' <summary>
	''' With the system theme the box is double-buffered and uses its default back color; otherwise
	''' it is painted with the window color.
	''' </summary>
	Public Sub New()
		If clTheme.IsSystemTheme Then
			Me.DoubleBuffered = True
			Me.ResetBackColor()
		Else
			Me.BackColor = SystemColors.Window
		End If
	End Sub

#End Region

#Region " Methods "

	''' <summary>
	''' At runtime the box collapses to 0x0 and hides when the group or table is empty or the
	''' definition has no items, but inside frmCustomFormDesigner it stays visible so it can still
	''' be edited. Items with neither FieldID nor PropertyName are skipped, and FieldID wins when
	''' both are set.
	''' </summary>
	Friend Sub InitControls(oCF As ucCustomForm, strMainTableID As String)
		mstrMainTable = strMainTableID

		If IsEmpty(AdditionalDataGroup) OrElse IsEmpty(strMainTableID) Then
			If TypeOf oCF.ParentForm IsNot frmCustomFormDesigner Then
				Size = New Drawing.Size(0, 0)
				Visible = False
			End If
		Else
			Dim sADDFields As clAdditionalDataConfiguration.clAdditionalDataDefinition = clAdditionalDataConfiguration.GetAdditionalDataConfigurationDefintion(TableMap(strMainTableID).Entity, AdditionalDataGroup)
			If sADDFields.Items.Any Then
				' Layout starts the first row at y 19, with labels at x 6 and inputs at x 103,
				' which is the label left plus the 91-pixel label width plus a 6-pixel gap.
				Dim iTop As Integer = 19
				Dim iLabelLeft As Integer = 6
				Dim iControlLeft As Integer = 103
				For Each oItem As clAdditionalDataConfiguration.clAdditionalDataDefinitionItem In sADDFields.Items
					If Not IsEmpty(oItem.FieldID) OrElse Not IsEmpty(oItem.PropertyName) Then
						Dim oLabel As ucCustomFormLabel = Nothing
						Dim oInput As System.Windows.Forms.Control = Nothing
						If IsNotEmpty(oItem.FieldID) Then
							If FieldMap.ContainsKey(oItem.FieldID) Then
								Dim sField As mdFieldmap.FieldMap.Entry = FieldMap(oItem.FieldID)
								oInput = GetControl(oCF, sField, oItem)
								' A checkbox shows its own caption, so it gets a desc tag instead
								' of a separate label.
								If TypeOf oInput Is System.Windows.Forms.CheckBox Then
									oInput.Tag = [MakeText](oInput.Tag) & "|desc," & sField.FieldID
								Else
									oLabel = New ucCustomFormLabel : oLabel.Tag = "desc," & sField.FieldID
								End If
							Else
								ShowHint(_TF("Die Fieldmap enthält das Feld {0} nicht.", oItem.FieldID))
							End If
						Else
							oInput = GetControl(oCF, strMainTableID, oItem.PropertyName, oItem)
							If oInput Is Nothing Then
								ShowHint(_TF("Der Eigenschaftstyp {0} zur Tabelle {1} existiert nicht.", oItem.PropertyName, strMainTableID))
								Continue For
							Else
								oLabel = New ucCustomFormLabel : oLabel.Text = _T(oItem.PropertyName)
								' The request targets path root/<property> and is stored under the
								' key Entity~Property, so a repeated property replaces its earlier
								' request.
								Dim oPropertyRequest As New clMimevelData.clPropertyRequest(oCF.DataBlock, Nothing, "root/" & oItem.PropertyName)
								oPropertyRequest.Property = oItem.PropertyName
								oPropertyRequest.PropertyGroup = AdditionalDataGroup
								oPropertyRequest.moTable = TableMap(mstrMainTable)
								oCF.PrefetchProperties(TableMap(mstrMainTable).Entity & "~" & oPropertyRequest.Property) = oPropertyRequest
								' The shared prefetch result is created once per form, with a root
								' row bound to the main table.
								If oCF.Prefetch Is Nothing Then
									oCF.Prefetch = New clMimevelData.clResult(New clMimevelData.clRow(oCF.DataBlock, Nothing, "root") With {.moTable = TableMap(mstrMainTable), .mstrId = "root"})
								End If
								' Copies every request collected on the form so far into the
								' prefetch result, not only the one just added.
								For Each entry As KeyValuePair(Of String, clMimevelData.clPropertyRequest) In oCF.PrefetchProperties
									oCF.Prefetch.Properties(entry.Key) = entry.Value
								Next
							End If
						End If

						If oInput IsNot Nothing Then
							Dim iY1 As Integer = iTop

							' Advances the next row top in 24-pixel steps until it covers the
							' input height. For example, at top 19 a 22-pixel box gives 43, while
							' an 80-pixel memo needs four steps and gives 115.
							Dim iNextTop As Integer = iY1
							Do Until (iY1 + oInput.Height) <= iNextTop : iNextTop = iNextTop + 24 : Loop
							' If the row would end below the box, a new column starts 195 pixels
							' to the right of the previous input column. The first wrap puts
							' labels at 298 and inputs at 389. A control taller than the box is
							' still placed at the top of the new column.
							If iNextTop > Height Then
								iLabelLeft = iControlLeft + 170 + 25
								iControlLeft = iControlLeft + 170 + 25 + 91
								iTop = 19

								Dim iY2 As Integer = iTop
								iNextTop = iY2
								Do Until (iY2 + oInput.Height) <= iNextTop : iNextTop = iNextTop + 24 : Loop
							End If

							If oLabel IsNot Nothing Then
								oLabel.Width = 91
								oLabel.Height = 22
								oLabel.Location = New Drawing.Point(iLabelLeft, iTop)
								Controls.Add(oLabel)
								oInput.Location = New Drawing.Point(iControlLeft, iTop)
							Else
								oInput.Location = New Drawing.Point(iLabelLeft, iTop)
							End If
							Controls.Add(oInput)
							iTop = iNextTop
						End If
					End If
				Next
			Else
				If TypeOf oCF.ParentForm IsNot frmCustomFormDesigner Then
					Size = New Drawing.Size(0, 0)
					Visible = False
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Builds the control for a fieldmap entry. The list tag comes from the item, else
	''' "enum,&lt;lookup&gt;" or "lookup,&lt;lookup&gt;" from the field, else empty, and the format
	''' is chosen the same way. The tag always holds get. It holds set only for a non-calculated
	''' field that is neither read-only nor disabled, giving for example "get,F|set,F|enum,L".
	''' </summary>
	Private Overloads Function GetControl(oCF As ucCustomForm, oField As mdFieldmap.FieldMap.Entry, oItem As clAdditionalDataConfiguration.clAdditionalDataDefinitionItem) As System.Windows.Forms.Control
		Dim strListTag As String = Coalesce(oItem.ListTag, If(oField.HasEnum, "enum," & oField.Lookup, If(oField.HasLookup, "lookup," & oField.Lookup, "")))
		Dim strFormat As String = Coalesce(oItem.Format, If(IsNotEmpty(oField.FieldFormat), oField.FieldFormat, ""))
		Dim oControl As System.Windows.Forms.Control = GetControl(oCF, oField.FieldType, strFormat, strListTag, oItem.MultiSelect, oItem.ReadOnly, oItem.Enabled, oItem.UnselectEnabled)

		Dim tags As New List(Of String)
		tags.Add("get," & oField.FieldID)

		If Not oField.IsCalculatedField AndAlso Not oItem.ReadOnly AndAlso oItem.Enabled Then
			tags.Add("set," & oField.FieldID)
		End If

		If TypeOf oControl Is System.Windows.Forms.CheckBox Then
			tags.Add("desc," & oField.FieldID)
		End If

		If IsNotEmpty(strListTag) Then
			tags.Add(strListTag)
		End If
		Dim strNewTag As String = String.Join("|", tags.ToArray)

		oControl.Tag = strNewTag

		' Controls with an extension also receive the joined tag as their "tag" property.
		If TypeOf oControl Is ICustomFormControl Then
			Dim properties As New Dictionary(Of String, String)
			properties.Add("tag", strNewTag)

			DirectCast(oControl, ICustomFormControl).Extension.SetProperties(properties)
		End If

		Return oControl
	End Function

	''' <summary>
	''' Returns Nothing when no property type exists for the table, group and name; InitControls
	''' then reports a hint and skips the item. Otherwise the control gets a get tag on
	''' "property~&lt;Property&gt;", plus a set tag only when it is editable.
	''' </summary>
	Private Overloads Function GetControl(oCF As ucCustomForm, strMainTableID As String, strPropertyName As String, oItem As clAdditionalDataConfiguration.clAdditionalDataDefinitionItem) As System.Windows.Forms.Control
		Dim oType As clPropertyType = clPropertyType.GetPropertyType(oCF.DataBlock, strMainTableID, AdditionalDataGroup, strPropertyName)
		If oType Is Nothing Then
			Return Nothing
		End If

		Dim oCustomFormMultiTypeControl As ucCustomFormMultiTypeControl = DirectCast(oCF.NewItem("multitypecontrol"), ucCustomFormMultiTypeControl)
		Dim tagValue As String = "property~" & oType.Property

		oCustomFormMultiTypeControl.Tag = "get," & tagValue
		oCustomFormMultiTypeControl.Height = 22
		oCustomFormMultiTypeControl.Width = 170
		If oItem.ReadOnly Then
			oCustomFormMultiTypeControl.Enabled = False
		ElseIf Not oItem.Enabled Then
			oCustomFormMultiTypeControl.Enabled = oItem.Enabled
		Else
			oCustomFormMultiTypeControl.Tag = [MakeText](oCustomFormMultiTypeControl.Tag) & "|set," & tagValue
		End If
		' Free-entry types are initialised by data type alone; all others load their choices
		' through the type's key and the form's data block.
		If oType.FreeEntry Then
			oCustomFormMultiTypeControl.Init(oType.DataType, oType.FreeEntry)
		Else
			oCustomFormMultiTypeControl.InitWithPWTable(oType.DataType, oType.Key, oCF.DataBlock)
		End If

		Return oCustomFormMultiTypeControl
	End Function

	''' <summary>
	''' Chooses the control by field type. A list tag on a string, memo or int field yields a
	''' multi-value box, a search box for "list," tags, or otherwise a combo box. Read-only disables
	''' list, blob and checkbox controls, while date and text controls stay enabled but read-only.
	''' </summary>
	Private Overloads Function GetControl(oCF As ucCustomForm, oFieldType As mdFieldmap.enFieldType, strFormat As String, strListTag As String, bMultiSelect As Boolean, bReadOnly As Boolean, bEnabled As Boolean, bUnselectEnabled As Boolean) As System.Windows.Forms.Control
		Dim oControl As System.Windows.Forms.Control = Nothing
		Dim bKeepHeight As Boolean = False
		Dim bKeepWidth As Boolean = False

		If IsNotEmpty(strListTag) AndAlso (oFieldType).IsAnyOf(mdFieldmap.enFieldType.enString, mdFieldmap.enFieldType.enMemo, mdFieldmap.enFieldType.enInt) Then
			If bMultiSelect Then
				oControl = oCF.NewItem("multivaluebox")
				If oFieldType = mdFieldmap.enFieldType.enMemo Then bKeepHeight = True
				DirectCast(oControl, ucCustomFormMultiValueBox).UnselectEnabled = bUnselectEnabled
			Else
				If strListTag.StartsWithCI("list,") Then
					oControl = oCF.NewItem("searchbox")
					DirectCast(oControl, ucSearchBox).UnselectEnabled = bUnselectEnabled
				Else
					oControl = oCF.NewItem("combobox")
					DirectCast(oControl, ucCustomFormComboBox).UnselectEnabled = bUnselectEnabled
				End If
			End If
			If bReadOnly Then
				bEnabled = Not bReadOnly
			End If
		Else
			Select Case oFieldType
				Case mdFieldmap.enFieldType.enBLOB : oControl = oCF.NewItem("blobcontrol")
					If bReadOnly Then bEnabled = Not bReadOnly
				Case mdFieldmap.enFieldType.enBool
					Dim oCfcbField As ucCustomFormCheckBox = oCF.NewItem("checkbox")
					If bReadOnly Then
						bEnabled = Not bReadOnly

					End If
					bKeepWidth = True
					oControl = oCfcbField
				Case mdFieldmap.enFieldType.enDate
					oControl = oCF.NewItem("datefield")
					DirectCast(oControl, ucCustomFormDateField).WithTime = False
					DirectCast(oControl, ucCustomFormDateField).AlwaysReadOnly = bReadOnly
					DirectCast(oControl, ucCustomFormDateField).ReadOnly = bReadOnly
				Case mdFieldmap.enFieldType.enTimeStamp
					oControl = oCF.NewItem("datefield")
					DirectCast(oControl, ucCustomFormDateField).WithTime = True
					DirectCast(oControl, ucCustomFormDateField).AlwaysReadOnly = bReadOnly
					DirectCast(oControl, ucCustomFormDateField).ReadOnly = bReadOnly
				Case mdFieldmap.enFieldType.enMemo
					Dim oCftbField As ucCustomFormTextBox = oCF.NewItem("textfield")
					If IsNotEmpty(strFormat) Then oCftbField.Format = strFormat
					oCftbField.ReadOnly = bReadOnly
					oCftbField.AlwaysReadOnly = bReadOnly
					bKeepHeight = True
					oControl = oCftbField
				Case Else
					Dim oCftbField As ucCustomFormTextBox = oCF.NewItem("textbox")
					If IsNotEmpty(strFormat) Then oCftbField.Format = strFormat
					oCftbField.AlwaysReadOnly = bReadOnly
					oCftbField.ReadOnly = bReadOnly
					' Numeric types are right-aligned.
					If IsOneOf(oFieldType, mdFieldmap.enFieldType.enAutoCounterInt, mdFieldmap.enFieldType.enFloat, mdFieldmap.enFieldType.enInt) Then oCftbField.TextAlign = HorizontalAlignment.Right
					oControl = oCftbField
			End Select
		End If

		oControl.Enabled = bEnabled

		' AlwaysDisabled and AlwaysReadOnly are looked up by name, so any control type exposing
		' them gets them set and other types are left alone.
		Dim objectType As Type = oControl.[GetType]()

		Dim prop As Reflection.PropertyInfo = objectType.GetProperty("AlwaysDisabled")
		If prop IsNot Nothing Then
			prop.SetValue(oControl, Not bEnabled)
		End If

		prop = objectType.GetProperty("AlwaysReadOnly")
		If prop IsNot Nothing Then
			prop.SetValue(oControl, bReadOnly)
		End If

		' The standard size is 22 by 170. Memo-style controls keep their own height and checkboxes
		' keep their own width.
		If Not bKeepHeight Then
			oControl.Height = 22
		End If

		If Not bKeepWidth Then
			oControl.Width = 170
		End If

		Return oControl
	End Function

#End Region

#Region "ICustomFormControl "
	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "AdditionalDataBox"
		End Get
	End Property

#End Region

End Class

Public Class ucMimevelPictureBox
	Inherits System.Windows.Forms.PictureBox

	''' <summary>
	''' True only when the current image was assigned through ImageAutoDispose and may be disposed
	''' by this box.
	''' </summary>
	Private mbAutoDisposeImage As Boolean = False

	''' <summary>
	''' Frees a previously owned image, then stores the new one as not owned, so the caller stays
	''' responsible for it.
	''' </summary>
	Public Property Image() As System.Drawing.Image
		Get
			Return MyBase.Image
		End Get
		Set(Value As System.Drawing.Image)
			DisposeOldImage()
			MyBase.Image = Value
			mbAutoDisposeImage = False
		End Set
	End Property

	''' <summary>
	''' Same as Image, but marks the new image as owned, so the next replacement or Dispose frees
	''' it.
	''' </summary>
	Public WriteOnly Property ImageAutoDispose() As System.Drawing.Image
		Set(Value As System.Drawing.Image)
			DisposeOldImage()
			MyBase.Image = Value
			mbAutoDisposeImage = True
		End Set
	End Property

	Private Sub DisposeOldImage()
		If Not mbAutoDisposeImage Then Exit Sub
		Dim oOldImage As System.Drawing.Image = MyBase.Image
		' Icon-store images marked non-disposable and shared resource instances are never
		' disposed. Clearing the flag prevents a second dispose of the same image.
		If oOldImage IsNot Nothing AndAlso (Not clIconStore.IsNonDisposableImage(oOldImage)) AndAlso (Not mimevel.res.Instances.Contains(oOldImage)) Then oOldImage.Dispose()
		mbAutoDisposeImage = False
	End Sub

	Protected Overrides Sub OnPaint(pe As PaintEventArgs)
		MyBase.OnPaint(pe)
	End Sub
	Protected Overrides Sub OnVisibleChanged(e As EventArgs)
		' Exceptions raised by the base visibility change are swallowed and handed to
		' SilentlyIgnoreException.
		Try
			MyBase.OnVisibleChanged(e)
		Catch ex As Exception
			SilentlyIgnoreException(ex)
		End Try
	End Sub

	Protected Overrides Sub Dispose(disposing As Boolean)
		' Assigning Nothing through ImageAutoDispose releases an owned image before the base
		' control is disposed.
		ImageAutoDispose = Nothing
		MyBase.Dispose(disposing)
	End Sub

End Class
