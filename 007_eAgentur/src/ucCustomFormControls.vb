' Attaches a helper object to each custom form control that holds its lazily assigned id, tag
' handler, timestamp and name. It applies a key/value property set from a layout definition, and
' it converts position and size between pixels and twips. SetProperties handles the special keys
' itself and gathers position into a twips rectangle. Other keys go to control properties through
' shared, cached PropertyDescriptors, and the bounds are applied once at the end. The GetField
' functions read "set", "get" and "desc" entries from the tag handler to link a control to a data
' field. The tab control exposes Enabled as its data, stays hidden while rights deny it, and
' adjusts its display rectangle in WndProc.
Option Explicit On
Option Strict On


Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class clCustomFormControlExtension ' not derived from ICustomFormControl\ the extension object is needed because the interface object cant be set to the control Tag property

	''' <summary>
	''' Zero means no id has been assigned yet; ObjectId replaces it on first read.
	''' </summary>
	Private mnId As Long = 0
	Private moTagHandler As clTagHandler
	Private mctrOwner As Control
	Private mnTimestamp As Integer = 0
	Private mstrName As String

	''' <summary>
	''' Both caches are Shared, so a lookup made for one control serves every later control of the
	''' same type.
	''' </summary>
	Private Shared gm_oPropertyDescriptorTypeCache As New Dictionary(Of System.Type, System.ComponentModel.PropertyDescriptorCollection)
	Private Shared gm_oPropertyDescriptorCache As New Dictionary(Of String, System.ComponentModel.PropertyDescriptor)

	Public Sub New(ctrOwner As Control)
		MyBase.New()
		mctrOwner = ctrOwner
	End Sub

	Public ReadOnly Property Control As Control
		Get
			Return mctrOwner
		End Get
	End Property

	Public ReadOnly Property ObjectId As Long
		Get
			If mnId = 0 Then
				' The id is fetched only on first access and then stays fixed for the lifetime of
				' this extension.
				mnId = mdForm.GetNextId()
			End If
			Return mnId
		End Get
	End Property

	Public ReadOnly Property TagHandler As clTagHandler
		Get
			If moTagHandler Is Nothing Then
				' A handler is built from Tag only when Tag is Nothing or a String; otherwise this
				' returns Nothing until SetProperties creates one.
				If mctrOwner.Tag Is Nothing OrElse TypeOf mctrOwner.Tag Is String Then
					moTagHandler = New clTagHandler(mdTypes.MakeText(mctrOwner.Tag))
				End If
			End If
			Return moTagHandler
		End Get
	End Property

	Public Property Timestamp As Integer
		Get
			Return mnTimestamp
		End Get
		Set(value As Integer)
			mnTimestamp = value
		End Set
	End Property


	Public Sub SetProperties(colProperties As Dictionary(Of String, String))

		' Static keeps the last tab index between calls on this instance, so relative "+n" and
		' "-n" values build on it.
		Static mnCurrentTabIndex As Integer = 0


		Dim oPaddingConverter As New PaddingConverter
		Dim oRect As Rectangle

		' Creates a handler even when the TagHandler getter would return Nothing, so that "tag",
		' "id" and "name" below always have one to work on.
		If moTagHandler Is Nothing Then
			moTagHandler = New clTagHandler
		End If

		' Tag is applied before the loop so that later "id" and "name" keys edit the new tag
		' rather than the old one.
		If colProperties.ContainsKey("tag") Then
			moTagHandler.Tag = colProperties("tag")
			mctrOwner.Tag = colProperties("tag")
		End If

		'------------------------------------------------
		' make sure controls position goes first
		' as it depends on many individual props
		'------------------------------------------------

		oRect = New Rectangle(
			CInt(mdToolsPrivate.PixelsToTwipsX(mctrOwner.Left)),
			CInt(mdToolsPrivate.PixelsToTwipsX(mctrOwner.Top)),
			CInt(mdToolsPrivate.PixelsToTwipsX(mctrOwner.Width)),
			CInt(mdToolsPrivate.PixelsToTwipsX(mctrOwner.Height))
		)

		'------------------------------------------------
		' Attention this works only of ReadOnly excludes
		' the control test in the ALWAYS... bools
		' there get the bools set as well!
		'------------------------------------------------
		For Each kvpProp As KeyValuePair(Of String, String) In colProperties
			Try
				Dim strKey As String = kvpProp.Key
				Dim strValue As String = kvpProp.Value

				' special properties, not usable as plain property assignment
				Select Case strKey.ToLower()
					Case "tag"
						' Setting strValue to Nothing marks a key as handled, so the generic
						' descriptor assignment after the Select is skipped.
						strValue = Nothing  ' tag is resolved, do not overwrite
					Case "image"
						MsgBox("false")
					' Position keys change only the rectangle, and only for ICustomFormControl
					' owners; keys not given keep the control's current bounds.
					Case "left", "top", "width", "height"
						If TypeOf Me.mctrOwner Is ICustomFormControl Then
							Select Case strKey.ToLower()
								Case "left"
									oRect.X = mdTypes.MakeInt(strValue)
								Case "top"
									oRect.Y = mdTypes.MakeInt(strValue)
								Case "width"
									oRect.Width = mdTypes.MakeInt(strValue)
								Case "height"
									' Edit 2016-10-26: In einigen Designs enthalten die Labels die Feldinhalte (Text) sowie auch
									' die Feldbeschriftungen (Caption). Auf der letzten Zeile steht dann folgendes:
									' <Label tag="label" left="855" top="2393" width="9111" height="5" />
									' Hier entsteht ein Problem, da die Höhe nach Lage der Dinge in der Konstruktion-Palette heißt.
									' Da ich nicht noch einmal alle Designs anpassen will, deswegen dieser Code-Trick
									' Edit 2016-12-20: Die Designs heißen nicht mehr "Konstruktion", aber man kann die Konstruktion-Palette immer noch auswählen
									Dim nHeight As Integer = mdTypes.MakeInt(strValue)
									' Example: height="5" is at most 300, so it becomes 22 pixels
									' converted to twips; height="400" is kept as 400.
									If nHeight <= 300 Then
										nHeight = CInt(mdToolsPrivate.PixelsToTwipsY(22))
									End If
									oRect.Height = nHeight
							End Select
						End If
						strValue = Nothing
					Case "text", "caption"
						mctrOwner.Text = strValue
						strValue = Nothing
					Case "tabindex"
						' Example: with a previous index of 10, "+2" gives 12 and "-3" gives 7; an
						' absolute "5" gives 5 and becomes the base for the next relative value.
						If strValue.StartsWith("+"c) Then
							strValue = (mnCurrentTabIndex + mdTypes.MakeInt(mdToolsPrivate.Mid(strValue, 2))).ToString()
						ElseIf strValue.StartsWith("-"c) Then
							strValue = (mnCurrentTabIndex - mdTypes.MakeInt(mdToolsPrivate.Mid(strValue, 2))).ToString()
						End If
						mnCurrentTabIndex = mdTypes.MakeInt(strValue)
						mctrOwner.TabIndex = mnCurrentTabIndex
						strValue = Nothing
					Case "id"
						' The id is stored as ButtonID in the tag, but strValue is left set, so it
						' also reaches the generic path for any "id" property.
						moTagHandler("ButtonID") = strValue
					Case "backcolor", "forecolor", "textcolor"
						Try
							' Continue For skips the rest of this iteration for labels with these
							' two values, so no color is assigned.
							If mdTools.IsOneOf(strValue, "16777215", "65280") AndAlso TypeOf mctrOwner Is ucCustomFormLabel Then
								Continue For	' do not blow up labels inside panels
							End If
							Dim col As Color = mdDeEncode.HtmlToColor(strValue)

							If strKey.EqualsCI("backcolor") Then
								mctrOwner.BackColor = col
							End If

							If strKey.EqualsCI("forecolor") Then
								mctrOwner.ForeColor = col
							End If

							If strKey.EqualsCI("textcolor") AndAlso TypeOf mctrOwner Is ucGroupBox Then
								CType(mctrOwner, ucGroupBox).TextColor = col
							End If

						Catch ex As Exception
							' An unparsable color is only traced; the loop goes on with the next
							' key.
							mdTracer.Trace($"{strKey} {strValue} ist nicht gültig.{vbNewLine}{ex.ToString()}")
						End Try

						strValue = Nothing
					Case "name"
						mctrOwner.Name = strValue
						If TypeOf mctrOwner Is ICustomFormControl Then
							Dim oControl As ICustomFormControl = CType(mctrOwner, ICustomFormControl)
							oControl.ControlName = strValue
							' After the name becomes a property, it is removed from the tag and
							' Tag is rewritten so the name is not kept in both places.
							If oControl.Extension.TagHandler.Exists("name") Then
								oControl.Extension.TagHandler.Delete("name")
								mctrOwner.Tag = oControl.Extension.TagHandler.Tag
							End If
						End If


						strValue = Nothing
					Case "backstyle", "shape"
						strValue = Nothing
					Case "chartlayout"
						Dim odModuleXmlDocument As New XmlDocument()
						' The value must be well-formed XML; its root element is passed by
						' reflection to a ChartLayoutXml property, and a parse or lookup failure
						' is caught below.
						odModuleXmlDocument.LoadXml(strValue)

						CType(mctrOwner, Object).GetType() _
						.GetProperty("ChartLayoutXml").SetValue(mctrOwner, odModuleXmlDocument.DocumentElement)

						strValue = Nothing
				End Select

				If strValue IsNot Nothing Then
					' Keys not matched above go to a same-named property; the lookup ignores case,
					' and a key with no matching property is skipped without notice.
					Dim pdpDesc As PropertyDescriptor = GetPropertyDescriptor(mctrOwner, strKey)
					If pdpDesc IsNot Nothing Then
						'------------------
						' recognized property
						' test for bool
						'------------------
						If pdpDesc.PropertyType.Equals(GetType(String)) Then
							pdpDesc.SetValue(mctrOwner, strValue)
						ElseIf pdpDesc.PropertyType.Equals(GetType(Boolean)) Then
							pdpDesc.SetValue(mctrOwner, mdTypes.MakeBool(strValue))
						ElseIf pdpDesc.PropertyType.Equals(GetType(Decimal)) Then
							pdpDesc.SetValue(mctrOwner, mdTypes.MakeDecimal(strValue))
						ElseIf pdpDesc.PropertyType.Equals(GetType(Padding)) Then
							Try
								' An invalid padding string is swallowed and the padding is left
								' unchanged.
								pdpDesc.SetValue(mctrOwner, oPaddingConverter.ConvertFromInvariantString(strValue))
							Catch
							End Try
						Else
							pdpDesc.SetValue(mctrOwner, mdTypes.MakeInt(strValue))
						End If

						' These comparisons are case-sensitive, unlike the lookup, so "readonly"
						' sets ReadOnly but not AlwaysReadOnly. Enabled is inverted:
						' Enabled="false" sets AlwaysDisabled to True.
						If "ReadOnly".Equals(strKey) Then
							Dim pdpDescEnabled As PropertyDescriptor = GetPropertyDescriptor(mctrOwner, "AlwaysReadOnly")
							If pdpDescEnabled IsNot Nothing Then
								pdpDescEnabled.SetValue(mctrOwner, mdTypes.MakeBool(strValue))
							End If
						End If
						If "Enabled".Equals(strKey) Then
							Dim pdpDescEnabled As PropertyDescriptor = GetPropertyDescriptor(mctrOwner, "AlwaysDisabled")
							If pdpDescEnabled IsNot Nothing Then
								pdpDescEnabled.SetValue(mctrOwner, Not mdTypes.MakeBool(strValue))
							End If
						End If

					End If
				End If

			Catch ex As Exception
				' A failure on one key is reported and the loop continues with the next key.
				mdTools.ShowError(ex)
			End Try
		Next

		Dim oCFCExtension As ICustomFormControl = CType(mctrOwner, ICustomFormControl)
		' Bounds are set once, after all keys are read, through the owner's extension; the cast
		' throws if the owner is not an ICustomFormControl.
		oCFCExtension.Extension.SetControlRect(oRect)

	End Sub

	''' <summary>
	''' Takes a rectangle in twips and converts each part to pixels before SetBounds.
	''' </summary>
	Public Sub SetControlRect(rect As System.Drawing.Rectangle)
		mctrOwner.SetBounds(
			CInt(mdToolsPrivate.TwipsToPixelsX(rect.Left)),
			CInt(mdToolsPrivate.TwipsToPixelsX(rect.Top)),
			CInt(mdToolsPrivate.TwipsToPixelsX(rect.Width)),
			CInt(mdToolsPrivate.TwipsToPixelsX(rect.Height))
		)
	End Sub

	''' <summary>
	''' Position and size properties take and return twips and convert to and from the control's
	''' pixel values.
	''' </summary>
	Public Property Left As Integer
		Get
			Return CInt(mdToolsPrivate.PixelsToTwipsX(mctrOwner.Left))
		End Get
		Set(value As Integer)
			mctrOwner.Left = CInt(mdToolsPrivate.TwipsToPixelsX(value))
		End Set
	End Property
	Public Property Width As Integer
		Get
			Return CInt(mdToolsPrivate.PixelsToTwipsX(mctrOwner.Width))
		End Get
		Set(value As Integer)
			mctrOwner.Width = CInt(mdToolsPrivate.TwipsToPixelsX(value))
		End Set
	End Property
	Public Property Top As Integer
		Get
			Return CInt(mdToolsPrivate.PixelsToTwipsY(mctrOwner.Top))
		End Get
		Set(value As Integer)
			mctrOwner.Top = CInt(mdToolsPrivate.TwipsToPixelsY(value))
		End Set
	End Property
	Public Property Height As Integer
		Get
			Return CInt(mdToolsPrivate.PixelsToTwipsY(mctrOwner.Height))
		End Get
		Set(value As Integer)
			mctrOwner.Height = CInt(mdToolsPrivate.TwipsToPixelsY(value))
		End Set
	End Property
	''' <summary>
	''' Exposes the background color as a packed ARGB integer.
	''' </summary>
	Public Property BackColor As Integer
		Get
			Return mctrOwner.BackColor.ToArgb()
		End Get
		Set(value As Integer)
			mctrOwner.BackColor = System.Drawing.Color.FromArgb(value)
		End Set
	End Property

	''' <summary>
	''' Returns a field id plus the control's data only when the tag has a "set" entry; in every
	''' other case it returns Nothing.
	''' </summary>
	Public Function GetFieldData() As clRowData.clFieldData

		If TagHandler.Exists("set") AndAlso TypeOf Control Is ICustomFormControl Then
			Dim strFieldIDSet As String = GetFieldIDSet()

			' special handling for checkboxes (used in editmasks)
			If TypeOf Control Is System.Windows.Forms.CheckBox OrElse TypeOf Control Is System.Windows.Forms.RadioButton Then
				' Checkbox-Felder haben auch noch irgendwo eine set-Property gefunden!
				' Die müssen nun abgefangen und so behandelt werden wie Optionbuttons

				' Wenn ein Sichtbar-Feld irgendwo ausgelöst wird und in einer Maske dann ja oder nein stehen muss, 
				If TagHandler.ItemValues("set").Length > 1 Then
					' Ort: Meldewesen, Vorkassentsgelte
					If TypeOf Me.Control.Parent Is GroupBox OrElse TypeOf Me.Control.Parent Is TabPage Then
						' Checkboxes and radio buttons with several "set" values are resolved
						' through the data of all sibling controls; it returns the entry whose
						' FieldID matches, or Nothing.
						Dim colFieldData As List(Of clRowData.clFieldData) = clDataBlock.GatherControlDataForUpdate(Me.Control.Parent.Controls)

						For Each fdField As clRowData.clFieldData In colFieldData
							If fdField.FieldID = strFieldIDSet Then
								Return fdField
							End If
						Next

						Return Nothing
					End If
				End If
			End If

			' Controls marked as not serialized, and ids starting with "property~" or starting
			' with "TID" and containing it, yield no field data.
			If TypeOf Control Is ucCustomFormControl AndAlso Not CType(Control, ucCustomFormControl).Serialize Then
				' Skip controls that are not meant to be serialized
				Return Nothing
			ElseIf strFieldIDSet.StartsWith("property~") Then
				Return Nothing
			ElseIf strFieldIDSet.StartsWith("TID") AndAlso strFieldIDSet.Contains("property~") Then
				Return Nothing
			Else
				Return New clRowData.clFieldData(strFieldIDSet, CType(mctrOwner, ICustomFormControl).Data)
			End If
		End If
		Return Nothing
	End Function

	Public Property Name As String
		Get
			Return mstrName
		End Get
		Set(value As String)
			mstrName = value
		End Set
	End Property

	Public Function GetPropertyDescriptor(ByVal oObject As Object, ByVal strPropName As String) As PropertyDescriptor ' extracted from clParamarray

		' The cache key joins the type name and the property name as given, so a different casing
		' is cached as a separate entry; failed lookups are cached as Nothing too.
		Dim strKey As String = TypeName(oObject) & strPropName
		Dim pdpDesc As PropertyDescriptor = Nothing


		If gm_oPropertyDescriptorCache.TryGetValue(strKey, pdpDesc) Then
			'------------------
			' Key was in cache
			'------------------
			Return pdpDesc
		Else
			'------------------
			' must look up
			'------------------
			Dim oType As Type = oObject.GetType()
			If Not (gm_oPropertyDescriptorTypeCache.ContainsKey(oType)) Then
				' The property collection of a type is read from TypeDescriptor only once and is
				' then reused.
				gm_oPropertyDescriptorTypeCache.Add(oType, TypeDescriptor.GetProperties(oType))
			End If

			'------------------
			' Cache it
			'------------------
			gm_oPropertyDescriptorCache(strKey) = gm_oPropertyDescriptorTypeCache(oType).Find(strPropName, True)
			Return gm_oPropertyDescriptorCache(strKey)
		End If

	End Function

	Public Function GetFieldIDGet() As String
		If Me.TagHandler.Exists("get") = True Then
			' Only the first value of the "get" entry is used.
			Return Me.TagHandler.ItemValues("get")(0)
		Else
			Return Nothing
		End If
	End Function


	Public Function GetFieldIDSet() As String
		If Me.TagHandler.Exists("set") = True Then
			Return Me.TagHandler.ItemValues("set")(0)
		Else
			Return Nothing
		End If
	End Function

	Public Function GetFieldID() As String
		' The order is "set" first, then "get", then "desc"; Nothing is returned when none exists.
		If Me.TagHandler.Exists("set") Then
			Return Me.TagHandler.ItemValues("set")(0)
		ElseIf Me.TagHandler.Exists("get") Then
			Return Me.TagHandler.ItemValues("get")(0)
		ElseIf Me.TagHandler.Exists("desc") Then
			Return Me.TagHandler.ItemValues("desc")(0)
		End If
		Return Nothing
	End Function

	Public Function GetFieldTypeSet() As mdFieldmap.enFieldType
		Dim strFieldID As String = GetFieldIDSet()
		If mdTools.IsNotEmpty(strFieldID) AndAlso mdGlobals.FieldMap.ContainsKey(strFieldID) Then
			Return mdGlobals.FieldMap(strFieldID).FieldType
		End If
		' Returning Nothing from an enum function yields the enum's zero value when no mapping is
		' found.
		Return Nothing
	End Function

End Class

Partial Public Class ucCustomFormTabControl
	Inherits ucStylableTabControl
	Implements ICustomFormControlContainer

	''' <summary>
	''' Created in the field initializer with Me, so the extension exists before the constructor
	''' body runs.
	''' </summary>
	Private moExtension As New clCustomFormControlExtension(Me)

	Public ToolTipText As String

	Public Sub New()
		Me.ReinitializeControls()

		If clTheme.IsSystemTheme Then
			'Damit beim Rendern keine Flackern entsteht
			Me.DoubleBuffered = True
			'Zur Sicherheit?
			Me.ResetBackColor()
		End If
	End Sub

	Shadows ReadOnly Property Extension As clCustomFormControlExtension Implements ICustomFormControl.Extension
		Get
			Return moExtension
		End Get
	End Property

	Public Property Data As Object Implements ICustomFormControl.Data
		Get
			' The tab control's data is its enabled state; assigned values are converted with
			' MakeBool.
			Return Me.Enabled
		End Get
		Set(value As Object)
			Me.Enabled = mdTypes.MakeBool(value)
		End Set
	End Property
	Shadows Property Caption As String
		Get
			Return Me.Text
		End Get
		Set(value As String)
			Me.Text = value
		End Set
	End Property
	<System.ComponentModel.Browsable(False)>
	Public ReadOnly Property TypeName As String Implements ICustomFormControl.TypeName
		Get
			Return "TabControl"
		End Get
	End Property

	Public Sub Zorder(ByVal o As Object) Implements ICustomFormControlContainer.Zorder
		Me.BringToFront()
	End Sub
	Public Property ControlName As String Implements ICustomFormControl.ControlName
		Get
			Return Me.Extension.Name
		End Get
		Set(value As String)
			Me.Extension.Name = value
		End Set
	End Property

	Public Sub SetFocus() Implements ICustomFormControl.SetFocus
		Me.Select()
	End Sub

	Shadows Property Visible As Boolean
		Get
			Return MyBase.Visible
		End Get
		Set(value As Boolean)
			' While rights deny access, any request to show the control is turned into hiding it.
			If RightsState = clRightsManagement.enRightsState.enDeny Then
				value = False
			End If
			MyBase.Visible = value
		End Set
	End Property

	Private mRightsState As clRightsManagement.enRightsState = clRightsManagement.enRightsState.enAllow

	<System.ComponentModel.DefaultValueAttribute(GetType(clRightsManagement.enRightsState), "enAllow")>
	Public Property RightsState As clRightsManagement.enRightsState
		Get
			Return mRightsState
		End Get
		Set(value As clRightsManagement.enRightsState)
			mRightsState = value
			' Setting enDeny hides the control at once; setting enAllow later does not make it
			' visible again.
			If mRightsState = clRightsManagement.enRightsState.enDeny Then
				Me.Visible = False
			End If
		End Set
	End Property

	Overrides Property BackColor As Color
		Get
			Return MyBase.BackColor
		End Get
		Set(value As Color)
			MyBase.BackColor = value
		End Set
	End Property
	Private Function ShouldSerializeBackColor() As Boolean 'Code from ControlPaint
		Return Me.BackColor.Equals(DefaultBackColor)
	End Function
	Public Overrides Sub ResetBackColor()
		Me.BackColor = DefaultBackColor
	End Sub
	''' <summary>
	''' The default background comes from the style sheet, so ResetBackColor applies the current
	''' style.
	''' </summary>
	Public Shared ReadOnly Property DefaultBackColor As Color
		Get
			Return clStyleSheet.BackColor
		End Get
	End Property

#Region "Remove TabControl's header when in system theme"

	Private Const TCM_FIRST As Integer = &H1300
	Private Const TCM_ADJUSTRECT As Integer = TCM_FIRST + 40

	Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
		' The rectangle in lParam is widened by 3 pixels left, right and bottom, and raised by 4
		' at the top when no header is shown. It is written back before the base handler processes
		' the message.
		If m.Msg = TCM_ADJUSTRECT Then
			Dim oRect As RECT = CType(m.GetLParam(GetType(RECT)), RECT)

			'Add a little more space to the they aren't cut off
			oRect.Left -= 3
			oRect.Right += 3
			If Not Me.ShowHeader Then
				oRect.Top -= 4
			End If
			oRect.Bottom += 3

			System.Runtime.InteropServices.Marshal.StructureToPtr(oRect, m.LParam, True)
		End If
		MyBase.WndProc(m)
	End Sub

	''' <summary>
	''' Sequential layout keeps the four integers in the order of the native RECT structure that
	''' lParam points to.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Private Structure RECT
		Public Left As Integer
		Public Top As Integer
		Public Right As Integer
		Public Bottom As Integer
	End Structure
#End Region

End Class

''' <summary>
''' Adds only a public ToolTipText field to the blob control.
''' </summary>
Public Class ucCustomFormBlobControl
	Inherits ucBlobControl

	Public ToolTipText As String

	Public Sub New()
	End Sub

End Class
