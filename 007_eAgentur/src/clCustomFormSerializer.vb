' Converts a custom form's control tree to and from an XML layout description. Reading the XML
' property walks the form's controls recursively and writes one element per control, keeping only
' values that differ from a freshly created control of the same type. Writing the property loads
' the XML, applies the stored design size and hands the element tree to ParseChildNodes. That
' method dispatches each element to a Parse*Node method, which creates controls through CF.AddItem
' and passes inherited default properties, a default type and a font down to nested elements.
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.ComponentModel
Imports System.Collections.Generic

Public Class clCustomFormSerializer
    ''' <summary>
    ''' Form whose controls are read and written; the constructors set it and every member uses it.
    ''' </summary>
    Private CF As ucCustomForm
    ''' <summary>
    ''' When True, Text attributes of items, frames and tab pages are kept as written instead of
    ''' going through _T, so a designer sees and saves the raw text.
    ''' </summary>
    Private mbForDesign As Boolean = False
    ''' <summary>
    ''' Properties compared and written per control by GetXMLFromControl, in this order; some names
    ''' get special handling there and others go through TypeDescriptor.
    ''' </summary>
    Public Shared AllowedCtrlProperties As String() = {"Size", "Location", "Left", "Top", "Width", "Height", "BackColor", "BorderStyle", "Enabled", "ReadOnly", "Text", "TextAlign", "CheckAlign", "UnselectEnabled", "Tag", "Extension", "Multiline", "Picture", "Font", "ShowInline", "id", "ControlName", "Style", "ShowCheckbox", "Checked", "CustomForm", "SortFields", "ConstantValues", "WhereClause", "ListFields", "TableID", "ShowWholeTable", "Mode", "AllowAddnew", "AllowDelete", "Margin", "Padding", "ValidatorType", "GroupBoxText", "ChartLayout", "ShowAllColumnsInTextbox", "Language", "ForeColor", "ScrollBars", "MultiSelect", "TabIndex", "Serialize", "TabStop", "BitFieldMode", "Minimum", "Maximum", "TickFrequency", "Multiplier", "Orientation", "TextColor", "ShowHeader", "Config", "ToolTipText", "AllowUnknownValue", "ValidatorRegEx", "ValidatorErrorMessage", "ValidationErrorPreventsSave", "WithTime", "ActiveClause", "QueryLimit", "ShowPopOut", "ShowStamper", "ShowCopy", "DefaultValue", "Anchor", "SelectedItemsAtTop", "Separator", "LinkTableID", "StrikeTroughHiddenItems", "LockDataRecord", "CategoryControlName", "CategoryFilterFieldID", "WordWrap", "ColumnConfig", "ColumnsName", "DMSTyp", "CreateThumbnail", "AdditionalDataGroup", "AutoSizeToCustomForm"}
    ''' <summary>
    ''' Font properties checked per control; differing ones go into a single font child element.
    ''' </summary>
    Public Shared AllowedFontProperties As String() = {"Name", "Size", "Bold", "Italic", "Underline"}

    Public Sub New(ByVal oCF As ucCustomForm)
        CF = oCF
    End Sub

    Public Sub New(ByVal oCF As ucCustomForm, ByVal bForDesign As Boolean)
        Me.New(oCF)
        mbForDesign = bForDesign
    End Sub

    ''' <summary>
    ''' Getter produces the layout XML of the current form, setter rebuilds the form's contents from
    ''' such XML.
    ''' </summary>
    Public Property XML() As String
        Get
            Dim oXMLdoc As New XmlDocument
            Dim oXML As XmlElement = NewNode(oXMLdoc, "xml")

            ' Controls are emitted first so the size attributes below are added to an already
            ' filled root.
            GetXMLFromControlContainer(CF.ControlsInternal, oXML)

            'DesignProps setzen
            Dim oXMLattr As XmlAttribute = oXMLdoc.CreateAttribute("DesignWidth")
            ' Stored size is the form's pixel size with auto scaling reverted and then converted
            ' to twips, written with invariant digits so parsing does not depend on the culture.
            oXMLattr.Value = CInt(PixelsToTwipsX(GetAutoScaleRevertedX(CF.Width))).ToString(Globalization.NumberFormatInfo.InvariantInfo)
            oXML.Attributes.Append(oXMLattr)

            oXMLattr = oXMLdoc.CreateAttribute("DesignHeight")
            oXMLattr.Value = CInt(PixelsToTwipsY(GetAutoScaleRevertedY(CF.Height))).ToString(Globalization.NumberFormatInfo.InvariantInfo)
            oXML.Attributes.Append(oXMLattr)

            ' The declaration is appended before the root so it is the first child of the
            ' document.
            oXMLdoc.AppendChild(oXMLdoc.CreateXmlDeclaration("1.0", "Windows-1252", Nothing))
            oXMLdoc.AppendChild(oXML)
            Return BeautifyXML(oXMLdoc.OuterXml)
        End Get
        Set(ByVal value As String)
            Dim oXMLdoc As New XmlDocument
            Try
                ' Null or empty input is treated as an empty layout: a bare xml root, so nothing
                ' is created but the design size check still runs.
                If String.IsNullOrEmpty(value) Then
                    oXMLdoc.AppendChild(oXMLdoc.CreateElement("xml"))
                Else
                    oXMLdoc.LoadXml(value)
                End If
            Catch ex As Exception
                ' Any load failure is replaced by a domain exception, so callers see one error
                ' type with a fixed message instead of the parser's exception.
                Throw New mimevel.common.Exceptions.MimevelException("Die XML-Beschreibung ist nicht gültig")
            End Try

            Dim nWidth As Integer = MakeInt(oXMLdoc.DocumentElement.GetAttribute("DesignWidth"))
            Dim nHeight As Integer = MakeInt(oXMLdoc.DocumentElement.GetAttribute("DesignHeight"))

            ' The size is only applied when both attributes exceed 500; a missing attribute is
            ' passed through MakeInt, and otherwise the form keeps its current size.
            If nWidth > 500 AndAlso nHeight > 500 Then
                CF.Size = New Size(CInt(TwipsToPixelsX(nWidth)), CInt(TwipsToPixelsY(nHeight)))
                CF.SetDesignSizeFromXml(nWidth, nHeight)
            End If


            ' Top-level elements are parsed with no parent control, no inherited defaults, empty
            ' default type and no font.
            ParseChildNodes(oXMLdoc.DocumentElement)

        End Set
    End Property

    ''' <summary>
    ''' Recursive dispatcher: each child element is routed by its lowercase name, unknown names are
    ''' ignored, and the inherited parent, defaults, default type and font go to the handler
    ''' unchanged.
    ''' </summary>
    Private Sub ParseChildNodes(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByVal oDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional ByVal oFont As Font = Nothing)
        For Each child As XmlNode In oNode.ChildNodes
            'Was ist es denn
            Select Case LCase(child.Name)
                Case "item"
                    Me.ParseItemNode(child, oParent, oDefaultProperties, strDefaultType, oFont)
                Case "group"
                    Me.ParseGroupNode(child, oParent, oDefaultProperties, strDefaultType, oFont)
                Case "frame"
                    Me.ParseFrameNode(child, oParent, oDefaultProperties, strDefaultType, oFont)
                Case "font"
                    Me.ParseFontNode(child, oParent, oDefaultProperties, strDefaultType, oFont)
                Case "code"
                    ParseCodeNode(child)
                Case "tabcontrol"
                    Me.ParseTabControlNode(child, oParent, oDefaultProperties, strDefaultType, oFont)
                Case "row"
                    ' Rows keep their running counter in this dictionary, so one is created when
                    ' none was inherited; it is assigned to the local variable, so later rows in
                    ' the same loop share it and continue the count.
                    If IsNothing(oDefaultProperties) Then
                        oDefaultProperties = New Dictionary(Of String, String)
                    End If

                    Me.ParseRowNode(child, oParent, oDefaultProperties, strDefaultType, oFont)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The first child of a code element is read as a CDATA section, and the script is only taken
    ''' when the form has no code yet, so existing code is not overwritten.
    ''' </summary>
    Private Sub ParseCodeNode(oNode As XmlNode)
        If CF.Code = "" Then
            Dim strCode As String = Decode(CType(oNode.ChildNodes(0), Xml.XmlCDataSection).InnerText)
            ' The sequence "]]>" cannot occur inside a CDATA section, so it is stored in the
            ' escaped form and restored here.
            If strCode.Contains("&rsqb;]>") Then
                strCode = strCode.Replace("&rsqb;]>", "]]>")
            End If
            CF.Code = strCode
        End If
    End Sub

    ''' <summary>
    ''' Builds a font from the element's attributes on top of the inherited font, then parses nested
    ''' elements with that font, so a font element acts as a scope for the controls inside it; the
    ''' built font is also returned.
    ''' </summary>
    Private Function ParseFontNode(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByVal oDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional oFont As Font = Nothing) As Font
        'Rückgabeobject
        Dim oRetFont As Font = Control.DefaultFont
        If Not IsNothing(oFont) Then
            ' The inherited font is cloned so the changes below do not alter the parent's font
            ' object.
            oRetFont = oFont.Clone()  'von bestehendem Font übernehmen
        End If

        'Alle Attribute des Nodes auslesen
        For Each oAttr As XmlNode In oNode.Attributes
            ' Attribute names are matched case-insensitively; each matching one replaces the font
            ' through a helper, so later attributes build on earlier ones.
            Select Case CStr(oAttr.Name).ToLower
                Case "name"
                    oRetFont = mdToolsPrivate.FontChangeName(oRetFont, oAttr.Value)
                Case "bold"
                    oRetFont = mdToolsPrivate.FontChangeBold(oRetFont, oAttr.Value)
                Case "italic"
                    oRetFont = mdToolsPrivate.FontChangeItalic(oRetFont, oAttr.Value)
                Case "underline"
                    oRetFont = mdToolsPrivate.FontChangeUnderline(oRetFont, oAttr.Value)
                Case "strikeout"
                    oRetFont = mdToolsPrivate.FontChangeStrikeout(oRetFont, oAttr.Value)
                Case "size"
                    ' Size text is parsed with InvariantToDouble, which also accepts a comma, e.g.
                    ' "8,25" becomes 8.25.
                    oRetFont = mdToolsPrivate.FontChangeSize(oRetFont, InvariantToDouble(oAttr.Value))
            End Select
        Next
        ParseChildNodes(oNode, oParent, oDefaultProperties, strDefaultType, oRetFont)

        Return oRetFont
    End Function

    ''' <summary>
    ''' Creates a group box from a frame element, puts it under the given parent and parses the
    ''' element's children into it.
    ''' </summary>
    Private Sub ParseFrameNode(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByVal oDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional ByVal vFont As Font = Nothing)
        Dim oDefaultProp As New Dictionary(Of String, String)
        Dim oFrame As ucCustomFormGroupBox
        Dim strTag As String = ""

        'uebernommne Defaultwerte
        Dim oMyFont As Font = Nothing
        If Not IsNothing(vFont) Then
            oMyFont = vFont
        End If

        'Alle Attribute des Nodes auslesen
        For Each oattr As XmlNode In oNode.Attributes
            If oattr.Name = "Text" Then
                ' Text is translated with _T unless the serializer runs for design; the other
                ' attributes are kept as written.
                oDefaultProp.Add(oattr.Name, If(mbForDesign, oattr.Value, _T(oattr.Value, Nothing)))
            Else
                oDefaultProp.Add(oattr.Name, oattr.Value)
            End If
        Next

        'Child nodes auslesen (FontNode)
        For Each oChild As XmlNode In oNode.ChildNodes
            Select Case LCase(oChild.Name)
                Case "font"
                    ParseFontNode(oChild, , , , vFont)
                Case "tag"
                    ' Several tag children are joined into one string by ParseTagNode.
                    ParseTagNode(oChild, strTag)
            End Select
        Next

        If strTag <> "" Then
            ' The combined tags are passed to AddItem under the "tag" key together with the
            ' attributes.
            oDefaultProp.Add("tag", strTag)
        End If

        ' AddItem gets no inherited defaults and no parent here; the parent is assigned
        ' afterwards.
        oFrame = DirectCast(CF.AddItem("frame", oDefaultProp, oMyFont, Nothing, Nothing), ucCustomFormGroupBox)
        oFrame.SuspendLayout()
        If Not IsNothing(oFrame) Then
            If Not IsNothing(oParent) Then oFrame.Parent = oParent

            ' Children go into the frame with the inherited defaults and font, not with the
            ' frame's own attributes, so frame settings do not spread to its items.
            Me.ParseChildNodes(oNode, oFrame, oDefaultProperties, strDefaultType, vFont)

            'Autofit content if it is needed
            If oDefaultProp.ContainsKey("fit") AndAlso MakeBool(oDefaultProp("fit")) Then
                oFrame.FitContent()
            End If
        End If
        oFrame.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' A group creates no control; it only merges its attributes into a copy of the inherited
    ''' defaults and sets the default type for the elements inside it.
    ''' </summary>
    Private Sub ParseGroupNode(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByVal oDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional oFont As Font = Nothing)
        Dim oDefaultProp As New Dictionary(Of String, String)
        'Alle Attribute des Nodes auslesen

        If Not IsNothing(oDefaultProperties) Then
            'Defaultattributes vom Parent übernehmen
            For Each oItem As KeyValuePair(Of String, String) In oDefaultProperties
                ' Copying keeps the caller's dictionary unchanged, so sibling groups do not see
                ' each other's attributes.
                oDefaultProp.Add(oItem.Key, oItem.Value)
            Next
        End If

        'Nodeattributes übernehmen und überschreiben
        For Each oattr As XmlNode In oNode.Attributes
            If oattr.Name = "type" Then
                ' The type attribute is not stored as a property but becomes the type for items
                ' that do not name their own.
                strDefaultType = oattr.Value
            Else
                oDefaultProp.Add(oattr.Name, oattr.Value)
            End If
        Next

        Me.ParseChildNodes(oNode, oParent, oDefaultProp, strDefaultType, oFont)
    End Sub

    ''' <summary>
    ''' Places the controls of one row: copies the inherited defaults, adds the row's own attributes
    ''' and sets a "top" value from a counter shared by all rows of the same parent dictionary.
    ''' </summary>
    Private Sub ParseRowNode(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByRef ParentDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional ByVal oFont As Font = Nothing)
        Dim oDefaultProp As New Dictionary(Of String, String)
        'Defaultattributes vom Parent übernehmen
        For Each oItem As KeyValuePair(Of String, String) In ParentDefaultProperties
            oDefaultProp.Add(oItem.Key, oItem.Value)
        Next

        'Nodeattributes übernehmen und überschreiben
        For Each oattr As XmlNode In oNode.Attributes
            Select Case oattr.Name
                Case "type"
                    strDefaultType = oattr.Value
                Case "field"
                    ' A field attribute looks up a field map entry and replaces the row's inner
                    ' XML with a generated label and control, which ParseChildNodes below then
                    ' parses like written items.
                    Dim oEntry As mdFieldmap.FieldMap.Entry = mdGlobals.FieldMap.Item(oattr.Value)

                    'Als Innerxml die neuen Tags hinzufügen
                    oNode.InnerXml = GetAutoLabel(oEntry).ToString &
                                 vbCrLf &
                                 GetAutoControl(oEntry).ToString

                Case Else
                    oDefaultProp.Add(oattr.Name, oattr.Value)
            End Select
        Next

        Dim nRow As Integer = 0
        If ParentDefaultProperties.ContainsKey("row") Then
            nRow = MakeInt(ParentDefaultProperties("row"))
        End If
        ' Top is 255 plus 330 times the value IncAfter returns for the counter, e.g. 255 for 0,
        ' 585 for 1 and 915 for 2.
        oDefaultProp("top") = (255 + IncAfter(nRow, 1) * 330).ToString()
        ' The counter is written back into the shared dictionary, so the next row at the same
        ' level continues from it.
        ParentDefaultProperties("row") = nRow.ToString

        Me.ParseChildNodes(oNode, oParent, oDefaultProp, strDefaultType, oFont)
    End Sub

    ''' <summary>
    ''' Creates a tab control from the element's attributes and one page for each tabpage child,
    ''' parsing each page's children into that page.
    ''' </summary>
    Private Sub ParseTabControlNode(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByVal oDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional ByVal vFont As Font = Nothing)
        Dim oDefaultProp As New Dictionary(Of String, String)
        Dim oTabControl As ucStylableTabControl

        'uebernommne Defaultwerte
        Dim oMyFont As Font = Nothing
        If Not IsNothing(vFont) Then
            oMyFont = vFont
        End If


        'Alle Attribute des Nodes auslesen
        For Each oattr As XmlNode In oNode.Attributes
            oDefaultProp.Add(oattr.Name, oattr.Value)
        Next

        ' As with frames, AddItem gets no defaults and no parent; the parent is assigned
        ' afterwards.
        oTabControl = CType(CF.AddItem("tabcontrol", oDefaultProp, oMyFont, Nothing, Nothing), ucStylableTabControl)
        oTabControl.SuspendLayout()
        If Not IsNothing(oTabControl) Then
            If Not IsNothing(oParent) Then oTabControl.Parent = oParent

            For Each subchild As XmlNode In oNode.ChildNodes
                ' Only children named exactly "tabpage" become pages; other children are ignored.
                If subchild.Name = "tabpage" Then
                    Dim newpage As New ucCustomFormTabPage()
                    ' Each page gets the control's width and its height minus the auto-scaled
                    ' value of 23 when the header is shown, e.g. 300 pixels minus the scaled 23 at
                    ' no scaling gives 277.
                    newpage.Size = New Size(oTabControl.Width, If(oTabControl.ShowHeader, oTabControl.Height - GetAutoScaledY(23), oTabControl.Height))
                    ' A missing Text attribute yields Nothing through the null-conditional access;
                    ' outside design mode the value goes through MakeText and _T.
                    newpage.Text = If(mbForDesign, subchild.Attributes("Text")?.Value, _T(MakeText(subchild.Attributes("Text")?.Value), Nothing))
                    oTabControl.TabPages.Add(newpage)
                    ' Page contents inherit the defaults, type and font that reached the tab
                    ' control, not the tab control's own attributes.
                    Me.ParseChildNodes(subchild, newpage, oDefaultProperties, strDefaultType, vFont)
                End If
            Next
        End If
        oTabControl.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Creates one control from an item element: collects its attributes as properties, reads tag,
    ''' font, picture and chart layout children, and passes everything with the inherited defaults
    ''' and parent to CF.AddItem.
    ''' </summary>
    Private Sub ParseItemNode(ByVal oNode As Xml.XmlNode, Optional ByVal oParent As Control = Nothing, Optional ByVal oDefaultProperties As Dictionary(Of String, String) = Nothing, Optional ByVal strDefaultType As String = "", Optional ByVal vFont As Font = Nothing)
        Dim oDefaultProp As New Dictionary(Of String, String)
        Dim i As Integer
        Dim ocheckNode As XmlNode
        Dim strTag As String = ""
        Dim strChildNode As String
        Dim oTempItemFont As Font = Control.DefaultFont
        Dim strpicture As String = Nothing
        ' Without a type attribute the item uses the default type set by an enclosing group or
        ' row.
        Dim strType As String = strDefaultType
        'Alle Attribute des Nodes auslesen
        For i = 0 To oNode.Attributes.Count - 1
            ocheckNode = oNode.Attributes.Item(i)

            ' The type attribute is matched case-insensitively and is not stored as a property.
            If EqualsCI(ocheckNode.Name, "type") Then
                strType = ocheckNode.Value
            Else
                CheckUpdatedPropName(strType, ocheckNode.Name)
                If ocheckNode.Name = "Text" Then
                    oDefaultProp.Add(ocheckNode.Name, If(mbForDesign, ocheckNode.Value, _T(ocheckNode.Value, Nothing)))
                Else
                    oDefaultProp.Add(ocheckNode.Name, ocheckNode.Value)
                End If
            End If
        Next

        If Not IsNothing(vFont) Then
            ' With no font child the item uses the inherited font, or the default control font
            ' when none was inherited.
            oTempItemFont = vFont
        End If

        'Child nodes auslesen (TagNode)
        For Each oChild As XmlNode In oNode.ChildNodes
            strChildNode = LCase(oChild.Name)
            Select Case strChildNode
                Case "tag"
                    ParseTagNode(oChild, strTag)
                Case "font"
                    ' A font child builds on the inherited font and replaces the item's font.
                    oTempItemFont = ParseFontNode(oChild, , , , vFont)
                Case "picture"
                    ' The picture becomes "Id,Size"; for labels the key stays "picture", since
                    ' CheckUpdatedPropName only renames "caption".
                    ParsePictureNode(oChild, strpicture)
                    Dim ss As String = "picture"
                    ss = CheckUpdatedPropName(strType, ss)
                    oDefaultProp.Add(ss, strpicture)
                Case "chartlayout"
                    ' The chart layout is stored as its raw inner XML under the lowercase key
                    ' "chartlayout".
                    oDefaultProp.Add(strChildNode, oChild.InnerXml)
            End Select
        Next

        If strTag <> "" Then
            oDefaultProp.Add("tag", strTag)
        End If

        ' Inherited defaults are passed separately from the item's own properties, so CF.AddItem
        ' receives both.
        CF.AddItem(strType, oDefaultProp, oTempItemFont, oDefaultProperties, oParent)

    End Sub

    ''' <summary>
    ''' Reads an attribute by its exact name, falling back to the all-lowercase name, e.g. "Id" then
    ''' "id".
    ''' </summary>
    Private Shared Function GetNamedItemValue(oNodeMap As Xml.XmlAttributeCollection, strName As String) As String
        Dim oNode As XmlNode = oNodeMap.GetNamedItem(strName)
        If oNode Is Nothing Then
            Return oNodeMap.GetNamedItem(strName.ToLower).Value
        End If
        Return oNode.Value
    End Function

    ''' <summary>
    ''' Writes the picture reference into strPicture as the Id and Size attribute values joined by a
    ''' comma.
    ''' </summary>
    Private Sub ParsePictureNode(ByVal oNode As Xml.XmlNode, ByRef strPicture As String)
        Dim [oN] As XmlAttributeCollection = oNode.Attributes
        Dim ID As String = GetNamedItemValue([oN], "Id")
        Dim sETS As String = GetNamedItemValue([oN], "Size")
        strPicture = ID & "," & sETS
    End Sub

    ''' <summary>
    ''' Appends one "Type,Value" entry to the collected tag string, separating entries with "|".
    ''' </summary>
    Private Sub ParseTagNode(ByVal oNode As Xml.XmlNode, ByRef strTag As String)
        Dim [oN] As XmlAttributeCollection = oNode.Attributes
        Dim sType As String = GetNamedItemValue([oN], "Type")
        Dim sValues As String = GetNamedItemValue([oN], "Value")

        If strTag <> "" Then
            strTag &= "|"
        End If

        ' A value that itself contains "|" is wrapped in double quotes so it is not read as two
        ' entries, e.g. Type "get" and Value "a|b" append "\"get,a|b\"".
        If IsNotEmpty(sValues) AndAlso sValues.Contains("|") Then
            strTag &= """" & sType & "," & sValues & """"
        Else
            strTag &= sType & "," & sValues
        End If
    End Sub

    ''' <summary>
    ''' Returns a Single despite its name; a comma is read as the decimal separator before invariant
    ''' parsing, so "10,5" and "10.5" both give 10.5.
    ''' </summary>
    Friend Shared Function InvariantToDouble(ByVal value As String) As Single
        If String.IsNullOrEmpty(value) Then Return CSng(CDbl(value))

        If value.Contains(",") Then
            value = value.Replace(",", ".")
        End If
        Return Single.Parse(value, Globalization.NumberFormatInfo.InvariantInfo)
    End Function

    ''' <summary>
    ''' Maps property names for control types, case-insensitively; only a label's "caption" becomes
    ''' "Text", every other name is returned unchanged.
    ''' </summary>
    Public Function CheckUpdatedPropName(ByVal strControlType As String, ByVal strProperty As String) As String
        Select Case strControlType.ToLower()
            Case "label"
                Select Case strProperty.ToLower()
                    Case "caption"
                        Return "Text"
                    Case Else
                        Return strProperty
                End Select
            Case Else
                Return strProperty
        End Select
    End Function

    Private Function NewNode(ByVal oXMLdoc As XmlDocument, ByVal strName As String) As XmlElement
        ' Elements are created with an empty namespace, so no xmlns attribute is written.
        Return oXMLdoc.CreateElement(strName, "")
    End Function

    ''' <summary>
    ''' Appends one element for a control: frames and tab controls recurse into their children,
    ''' other types become item elements with a Type attribute; each allowed property is written
    ''' only when its text differs from a new control of the same type.
    ''' </summary>
    Public Sub GetXMLFromControl(ByVal oCtr As ICustomFormControl, ByVal oNode As XmlElement)
        Dim oVal As Object
        Dim oDefaultVal As Object = Nothing
        Dim oItem As XmlElement
        Dim oFontNode As XmlElement
        Dim oXMLdoc As XmlDocument = oNode.OwnerDocument
        ' The tag handler's collection is written as tag child elements after the properties.
        Dim oTH As clTagHandler = oCtr.Extension.TagHandler
        Dim oCF As ucCustomForm
        Dim oPaddingConverter As New PaddingConverter()
        Select Case oCtr.TypeName.ToLower
            Case "frame"
                oItem = NewNode(oXMLdoc, "frame")
                If TypeOf oCtr Is GroupBox Then
                    GetXMLFromControlContainer(DirectCast(oCtr, GroupBox).Controls, oItem)
                End If
            Case "tabcontrol"
                oItem = NewNode(oXMLdoc, "tabcontrol")
                If TypeOf oCtr Is TabControl Then
                    Dim oTabCtr As TabControl = DirectCast(oCtr, TabControl)
                    For Each oIT As TabPage In oTabCtr.TabPages
                        Dim oTab As XmlElement = NewNode(oXMLdoc, "tabpage")
                        oTab.SetAttribute("Text", oIT.Text)
                        oItem.AppendChild(oTab)
                        GetXMLFromControlContainer(oIT.Controls, oTab)
                    Next
                End If
            Case Else
                oItem = NewNode(oXMLdoc, "item")
                oItem.SetAttribute("Type", oCtr.TypeName)
        End Select

        'eine neue Instanz dieses Controls erzeugen -> DefaltValues ermitteln
        Dim oDefaultCtr As ICustomFormControl = CF.NewItem(oCtr.TypeName)
        ' The comparison control is scaled by the same font factor, so scaled default values
        ' compare equal to unchanged ones.
        DirectCast(oDefaultCtr, Control).Scale(FontAutoScaleFactor)
        'einsprungadresse für Errorhandling
        Try
            Dim strProp As String

            'alle gewünschtn Propertys "durchfragen"
            For Each strProp In AllowedCtrlProperties
                ' Each property has its own Try, so one property that cannot be read is skipped
                ' without stopping the others.
                Try
                    oDefaultVal = Nothing

                    Select Case strProp.ToLower
                    'Location Positionen müßen mit AutoScale für eAgentur displaymäßig abgeglichten werden!!!
                    'Beide Richtungen beachten, daher wird revertiert
                        Case "left", "width"
                            ' Positions and sizes are read from the extension and reverted from
                            ' auto scaling, so stored values do not depend on the current display
                            ' scaling.
                            oVal = GetAutoScaleRevertedX(CType(CallByName(oCtr.Extension, strProp, CallType.Get), Integer))
                        Case "top", "height"
                            oVal = GetAutoScaleRevertedY(CType(CallByName(oCtr.Extension, strProp, CallType.Get), Integer))
                    'CHG00005138: Abfrage auf NULL durch oCtr.Extension automatisch möglich, diese Methode basiert auf Erzeugung (siehe CF.NewItem(CtrType))!!
                        Case "tag"
                            ' The control's Tag is copied into the tag handler before the tag
                            ' children are written below; no Tag attribute is written, since both
                            ' values stay Nothing.
                            If MakeText(oCtr.Extension.TagHandler.Tag) <> MakeText(oCtr.Extension.Control.Tag) Then
                                oCtr.Extension.TagHandler.Tag = MakeText(oCtr.Extension.Control.Tag)
                            End If
                            oVal = Nothing
                        Case "multiline"
                            If TypeOf oCtr Is ucMultiValueBox Then
                                oVal = DirectCast(oCtr, ucMultiValueBox).Multiline
                                oDefaultVal = False
                            Else
                                oVal = Nothing
                            End If
                        Case "backcolor",
                         "textcolor",
                         "forecolor"
                            ' A read-only TextBox writes none of the three colors.
                            If TypeOf oCtr Is TextBox AndAlso DirectCast(oCtr, TextBox).ReadOnly Then
                                Continue For
                            ElseIf strProp.EqualsCI("textcolor") Then
                                If TypeOf oCtr.Extension.Control Is ucGroupBox Then
                                    oVal = DirectCast(oCtr.Extension.Control, ucGroupBox).TextColor.ToArgb
                                    oDefaultVal = DirectCast(oDefaultCtr.Extension.Control, ucGroupBox).TextColor.ToArgb
                                    ' A color that differs from the default but equals the style
                                    ' sheet color counts as default and is not written, so style
                                    ' sheet colors are not saved into the layout.
                                    If CInt(oVal) <> CInt(oDefaultVal) AndAlso DirectCast(oCtr.Extension.Control, ucGroupBox).TextColor = clStyleSheet.ForeColor Then
                                        oDefaultVal = clStyleSheet.ForeColor.ToArgb
                                    End If
                                Else
                                    oVal = Nothing
                                End If
                            Else
                                If strProp.EqualsCI("forecolor") Then
                                    oVal = oCtr.Extension.Control.ForeColor.ToArgb
                                    oDefaultVal = oDefaultCtr.Extension.Control.ForeColor.ToArgb

                                    If CInt(oVal) <> CInt(oDefaultVal) AndAlso oCtr.Extension.Control.ForeColor = clStyleSheet.ForeColor Then
                                        oDefaultVal = clStyleSheet.ForeColor.ToArgb
                                    End If
                                Else
                                    oVal = oCtr.Extension.Control.BackColor.ToArgb
                                    oDefaultVal = oDefaultCtr.Extension.Control.BackColor.ToArgb

                                    If CInt(oVal) <> CInt(oDefaultVal) AndAlso oCtr.Extension.Control.BackColor = clStyleSheet.BackColor Then
                                        oDefaultVal = clStyleSheet.BackColor.ToArgb
                                    End If
                                End If
                            End If

                            'ColorExclusionTroubleWithKopfzeile
                            oCF = If(TypeOf oCtr Is ucCustomForm, CType(oCtr, ucCustomForm), mdTools.FindAncestor(Of ucCustomForm)(TryCast(oCtr, Control), 100))
                            ' Forms whose name ends with "_Kopfzeile" store the current header
                            ' back color as the default scheme's header color, and treat that
                            ' color as default so it is not written.
                            If oCF?.CustomFormName?.EndsWith("_Kopfzeile") Then
                                If CInt(oVal) = PrimaryColor.GetHeaderBackColor.ToArgb Then
                                    oVal = ColorTranslator.FromHtml(clTheme.GetDefaultScheme.HeaderBackColor).ToArgb
                                End If

                                If CInt(oVal) = ColorTranslator.FromHtml(clTheme.GetDefaultScheme.HeaderBackColor).ToArgb Then
                                    oDefaultVal = oVal
                                End If
                            End If
                        Case "text"
                            Dim bCheckText As Boolean = False

                            'Textinhalt umkehren wenn es sich nicht um ein Textfeld handelt,
                            'Labels haben z.B. das Attribut text immer hat aber keine Tags
                            '(Anzeigetexte von Labels dürfen nicht übersetzt werden)
                            Select Case oCtr.TypeName
                                ' For these input types the text is kept only when there is no
                                ' "get" tag; other types keep it only without a "desc", "header"
                                ' or "group" tag.
                                Case "TextBox", "RichTextBox", "TextField", "CodeEditor", "SearchBox", "DateField", "ComboBox"
                                    bCheckText = Not oCtr.Extension.TagHandler.Exists("get")
                                Case Else
                                    bCheckText = Not oCtr.Extension.TagHandler.Exists("desc", "header", "group")
                            End Select

                            If bCheckText Then
                                oVal = oCtr.Extension.Control.Text
                                oDefaultVal = oDefaultCtr.Extension.Control.Text
                            Else
                                oVal = Nothing
                            End If

                        Case "controlname"
                            ' The value is written under the attribute name "Name".
                            strProp = "Name"
                            oVal = oCtr.ControlName
                        Case "tabindex"
                            ' Tab indexes below 1000 are never written.
                            If oCtr.Extension.Control.TabIndex >= 1000 Then
                                oVal = oCtr.Extension.Control.TabIndex
                            Else
                                Continue For
                            End If
                        ' These names are never written as attributes; the font goes into its own
                        ' element below.
                        Case "size", "location", "extension", "font", "padding"
                            oVal = Nothing
                        Case "chartlayout"
                            ' Wenn die neue Property auch existiert
                            If oCtr.GetType.GetProperty("ChartLayoutXml") IsNot Nothing Then
                                ' The chart layout is imported as a child element, and oVal is set
                                ' equal to the default so no attribute is added as well.
                                oVal = oCtr.GetType.GetProperty("ChartLayoutXml").GetValue(oCtr, Nothing)
                                Dim oChartLayout As XmlNode = oXMLdoc.ImportNode(oVal, True)
                                Dim oChartLayoutXml As XmlElement = NewNode(oXMLdoc, "chartlayout")
                                oChartLayoutXml.AppendChild(oChartLayout)
                                oItem.AppendChild(oChartLayoutXml)

                                oVal = oDefaultVal
                            Else
                                Continue For
                            End If
                        Case "margin"
                            oDefaultVal = oPaddingConverter.ConvertToInvariantString(oDefaultCtr.Extension.Control.Margin)
                            Dim oMargin As Padding = oCtr.Extension.Control.Margin
                            ' Only a margin that differs from the default is reverted; all four
                            ' sides go through GetAutoScaleRevertedX, and the value is written as
                            ' an invariant string.
                            If oCtr.Extension.Control.Margin <> oDefaultCtr.Extension.Control.Margin Then
                                ' return the saved values to the original
                                oMargin.Left = GetAutoScaleRevertedX(oMargin.Left)
                                oMargin.Top = GetAutoScaleRevertedX(oMargin.Top)
                                oMargin.Right = GetAutoScaleRevertedX(oMargin.Right)
                                oMargin.Bottom = GetAutoScaleRevertedX(oMargin.Bottom)
                            End If
                            oVal = oPaddingConverter.ConvertToInvariantString(oMargin)
                        Case "tooltip"

                            oDefaultVal = Nothing
                            If TypeOf oCtr Is IHasToolTipText Then
                                oVal = DirectCast(oCtr, IHasToolTipText).ToolTipText
                            Else
                                oVal = Nothing
                            End If
                        Case Else
                            ' Any other property is read through TypeDescriptor on both controls,
                            ' case-insensitively, and only when both have it.
                            Dim cprop As PropertyDescriptorCollection = TypeDescriptor.GetProperties(oCtr)
                            Dim cpropDefault As PropertyDescriptorCollection = TypeDescriptor.GetProperties(oDefaultCtr)
                            Dim pd As PropertyDescriptor = cprop.Find(strProp, True)
                            Dim pdDefault As PropertyDescriptor = cpropDefault.Find(strProp, True)

                            If Not pd Is Nothing AndAlso Not pdDefault Is Nothing Then
                                oVal = pd.GetValue(oCtr)
                                oDefaultVal = pdDefault.GetValue(oDefaultCtr)
                            Else
                                oVal = Nothing
                            End If

                    End Select

                    ' Values are compared as text, so equal values of different types count as
                    ' unchanged.
                    If MakeText(oVal) <> MakeText(oDefaultVal) Then
                        oItem.SetAttribute(strProp, MakeText(oVal))
                    End If

                Catch ex As Exception
                End Try
            Next

            oFontNode = Nothing
            For Each strProp In AllowedFontProperties
                oVal = CallByName(oCtr.Extension.Control.Font, strProp, CallType.Get)
                oDefaultVal = CallByName(oDefaultCtr.Extension.Control.Font, strProp, CallType.Get)
                If strProp.Equals("size", StringComparison.CurrentCultureIgnoreCase) Then
                    ' Sizes that MakeLong maps to the same value are skipped; differing sizes are
                    ' written with invariant digits.
                    If MakeLong(oVal) = MakeLong(oDefaultVal) Then
                        Continue For
                    End If
                    oVal = MakeDouble(oVal, Nothing).ToString(Globalization.NumberFormatInfo.InvariantInfo)
                End If
                ' The font name "Microsoft Sans Serif" is never written.
                If MakeText(oVal) <> MakeText(oDefaultVal) AndAlso MakeText(oVal) <> "Microsoft Sans Serif" Then
                    ' The font element is only created once a property differs.
                    If oFontNode Is Nothing Then
                        oFontNode = NewNode(oXMLdoc, "font")
                    End If
                    oFontNode.SetAttribute(strProp, MakeText(oVal))
                End If
            Next

            If Not oFontNode Is Nothing Then
                oItem.AppendChild(oFontNode)
            End If

            'Alle anderen Tags (dynamische !) checken!!!
            Dim oTag As XmlElement
            For Each odict As KeyValuePair(Of String, String) In oTH.Collection
                oTag = oXMLdoc.CreateElement("tag", "")
                oTag.SetAttribute("Type", odict.Key)
                oTag.SetAttribute("Value", odict.Value)
                oItem.AppendChild(oTag)
            Next

        Catch ex As Exception
            ' Errors outside the per-property handlers are shown to the user, and the item is
            ' still appended below with what was collected.
            mdTools.ShowError(ex, Nothing, True)
        End Try

        ' An item with UnselectEnabled true and a non-empty DefaultValue only triggers a hint; it
        ' is still written.
        If oItem.HasAttribute("UnselectEnabled") AndAlso MakeBool(oItem.Attributes("UnselectEnabled").InnerText) _
        AndAlso oItem.HasAttribute("DefaultValue") AndAlso IsNotEmpty(oItem.Attributes("DefaultValue").InnerText) Then
            ShowHint(CType(Form.ActiveForm, clFormWrapper), _TF("Unselect Enabled=tue und ein gesetzter DefaultValue ({0}) bei Control {1} ist nicht erlaubt", oItem.Attributes("DefaultValue").InnerText, oCtr.ControlName))
        End If


        oNode.AppendChild(oItem)

    End Sub

    ''' <summary>
    ''' Serializes the controls of one container in the order ControlPositionSort gives them; only
    ''' controls implementing ICustomFormControl produce elements.
    ''' </summary>
    Public Sub GetXMLFromControlContainer(ByVal oControls As Control.ControlCollection, ByVal oNode As XmlElement)
        Dim oCtr As Control
        'alle Controls abarbeiten
        If oControls.Count <> 0 Then
            ' Sorting works on a copy, so the container's own control order is not changed.
            Dim oColl As Control() = New Control(oControls.Count - 1) {}
            oControls.CopyTo(oColl, 0)
            ControlPositionSort(oColl)

            For Each oCtr In oColl
                If TypeOf oCtr Is ICustomFormControl Then
                    GetXMLFromControl(CType(oCtr, ICustomFormControl), oNode)
                End If
            Next
        End If
    End Sub
    'degeneriert derzeit alle Controls welche KEIN (NOCH NICHT - weil historisch - Nachziehen!) ICustomFormControl sind
End Class
