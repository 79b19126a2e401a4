' Loads an XML explorer configuration of tabs, tab levels, page descriptors and menus, then builds
' one tab page per authorized tab definition and keeps the selected record, its data panes, the
' unsaved-change list and the record lock in step. The configuration text first goes through
' PreProcessXML, which expands TabDefinitions tags from database rows. An XmlSerializer then reads
' it, and its unknown-attribute and unknown-element handlers splice in stored custom forms and map
' flat tab elements onto tab levels. InitTree turns the definitions into ucDataExplorerTab pages
' whose data panes share one container panel and are brought to front on demand. Selection flows
' from a filter tree through the tab into UpdateUI, and NotifyBeforeSelChange runs before each
' switch so that dirty edits, tracked by Changes and Dirty, are saved or discarded.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization
Imports eAgentur.xtbl

Public Class ucDataExplorer

  Partial Public Class Configuration

    ''' <summary>
    ''' Extra types the full serializer must know beyond those reachable from Configuration's
    ''' declared members, so that derived page descriptors and filter items written with xsi:type
    ''' can be read. The same array also goes to serializers built for other root types, such as
    ''' TabLevel or an included form's type.
    ''' </summary>
    Private Shared oAdditionalXmlSerializationTypes As Type() = {GetType(ucDataExplorer.TabDefinition),
                                                                 GetType(ucDataExplorer.TabLevel),
                                                                 GetType(mdFieldmap.JoinMapEntry),
                                                                 GetType(ucDataExplorer.MenuDefinition),
                                                                 GetType(ucDataExplorer.clPageList),
                                                                 GetType(ucDataExplorer.clPageList.clPageDescriptorCustomForm),
                                                                 GetType(ucDataExplorer.clPageList.clPageDescriptorCustomFormSet),
                                                                 GetType(ucDataExplorer.clPageList.clPageDescriptorMasterDetail),
                                                                 GetType(ucDataExplorer.clPageList.clPageDescriptorRandomForm),
                                                                 GetType(ucDataExplorer.clPageList.clPageDescriptorStack),
                                                                 GetType(ucDataExplorer.clPageList.clPageDescriptorWebForm),
                                                                 GetType(clMultiRowControlFilterItemCheckBox),
                                                                 GetType(clMultiRowControlFilterItemComboBox),
                                                                 GetType(clMultiRowControlFilterItemDateNavigator)}

    Public Property Tabs As New List(Of ucDataExplorer.TabDefinition)

    Public Property Menus As New List(Of ucDataExplorer.MenuDefinition)

    ''' <summary>
    ''' Any element named Config is kept as raw XML rather than mapped to members, so its contents
    ''' pass through a read and a GetXML round trip unchanged.
    ''' </summary>
    <XmlAnyElement("Config")>
    Public Property Config As XElement

    Private Shared Function GetSerializerFull() As XmlSerializer

      Return GetSerializerFull(GetType(ucDataExplorer.Configuration))
    End Function

    ''' <summary>
    ''' Takes the root type as a parameter so the same cached, handler-equipped serializer setup
    ''' also serves nested reads: DeserializeArrayOfTabPages passes TabLevel, and
    ''' Serializer_UnknownAttribute passes the type of the object that holds an Include or Import.
    ''' </summary>
    Public Shared Function GetSerializerFull(mainType As Type) As XmlSerializer

      Return GetCachedXmlSerializer(mainType,
                                    oAdditionalXmlSerializationTypes,
                                    Sub(oSerializer As XmlSerializer)
                                      AddHandler oSerializer.UnknownElement, AddressOf Serializer_UnknownElement
                                      AddHandler oSerializer.UnknownAttribute, AddressOf Serializer_UnknownAttribute
                                    End Sub)
    End Function

    Public Shared Sub Serializer_UnknownAttribute(sender As Object, e As XmlAttributeEventArgs)

      ' Include and Import both name a stored custom form whose XML is read into a fresh instance
      ' of the object being deserialized. Its public fields are then copied over that object.
      ' Import may also rename placeholders in that form before it is read.
      If e.Attr.Name = "Include" OrElse e.Attr.Name = "Import" Then
        Dim strIncludeFormID As String = ""

        Dim strRemapFieldIDs As String() = {}
        ' An Import value holds the form ID, a space, and then remap entries. A space at position
        ' 0 fails the > 0 test, so the whole value is then used as the form ID.
        If e.Attr.Name = "Import" AndAlso e.Attr.Value.IndexOf(" "c) > 0 Then
          Dim strAttrname As String = e.Attr.Value
          strIncludeFormID = strAttrname.Substring(0, strAttrname.IndexOf(" "c))
          ' The remainder after the first space is split on comma and equals sign with
          ' single-quote quoting. The loop below reads the resulting entries in pairs.
          strRemapFieldIDs = clStrUtil.SplitWithDelimAndQuote(strAttrname.Substring(strAttrname.IndexOf(" "c) + 1), ",=", "'")
        Else
          strIncludeFormID = e.Attr.Value
        End If
        Dim strCustomForm As String = Nothing
        Try
          ' A pooled data block is leased only for loading the form row; disposing the lease at
          ' End Using hands it back before the XML is parsed.
          Using oDataBlock As clDataBlockPool.Lease = clDataBlockPool.Acquire("ucDataExplorer.Serializer_UnknownAttribute")
            oDataBlock.DataBlock.GetRow(New clRowIdentifier(strIncludeFormID, CF.Table.DefaultOwner(), CF.Table), False, False)
            strCustomForm = mdCustomForm.GetCustomForm(oDataBlock.DataBlock, strIncludeFormID).XML
          End Using

          If e.Attr.Name = "Import" AndAlso strRemapFieldIDs IsNot Nothing Then
            ' Entries are read as (output, input) pairs. An output ending in ':' names a
            ' placeholder: for the pair "X:" and "AB1", every "$X" in the form XML becomes "AB1".
            ' The pattern is a regex without an end anchor, so "$X" also matches the start of
            ' "$XY". An odd entry count makes n + 1 run past the array; the resulting exception
            ' lands in the Catch below and is shown as an error.
            For n As Integer = 0 To strRemapFieldIDs.Length - 1 Step 2
              Dim strOutputFieldID As String = strRemapFieldIDs(n)
              Dim strInputFieldID As String = strRemapFieldIDs(n + 1)
              If strOutputFieldID.EndsWith(":"c) Then
                strCustomForm = strCustomForm.RegexReplace("\$" & strOutputFieldID.Substring(0, strOutputFieldID.Length - 1), strInputFieldID)
              End If
            Next
          End If

          ' The form must be non-empty and not the default form. The nested Deserialize uses a
          ' serializer with these same handlers, so an included form may itself Include or Import
          ' another.
          If Not String.IsNullOrEmpty(strCustomForm) AndAlso Not mdCustomForm.IsDefaultForm(strCustomForm) Then
            Dim oTmp As Object = GetSerializerFull(e.ObjectBeingDeserialized.GetType).Deserialize(
                                          New IO.StringReader(strCustomForm))
            ' The copy covers public fields only, not properties, and it overwrites the including
            ' object's values. XmlSerializer handles attributes before child elements, so child
            ' elements written inside the including element are applied afterwards and take
            ' precedence over the copied values.
            For Each oField As Reflection.FieldInfo In e.ObjectBeingDeserialized.GetType.GetFields
              oField.SetValue(e.ObjectBeingDeserialized, oField.GetValue(oTmp))
            Next
          Else
            mdTools.ShowError(_TF("Die eingebundene Oberfläche {0} konnte nicht gefunden werden", strIncludeFormID))
          End If
        Catch ex As Exception
          ' Lookup and parse failures are reported to the user and swallowed, so deserialization
          ' of the rest of the configuration continues with the object as it stood.
          mdTools.ShowError(ex, _TF("Fehler beim lesen der eingebundenen Oberfläche {0}", strIncludeFormID))
        End Try
      ElseIf e.Attr.Name = "ShowCondition" Then
        ' ShowCondition is a public field, which the serializer maps to an element. Written as an
        ' attribute it arrives here instead. The cast fails for any object that is not a page
        ' descriptor.
        CType(e.ObjectBeingDeserialized, ucDataExplorer.clPageList.clPageDescriptor).ShowCondition = e.Attr.Value
      End If
    End Sub

    ''' <summary>
    ''' Lets a TabDefinition be written flat, with table, fields and pages as its own child elements
    ''' instead of inside Levels. Unprefixed names fill the first entry of layer 0; names with a Sub
    ''' prefix fill the first entry of layer 1. GetLevel creates a missing layer on demand. Elements
    ''' on any other object type are ignored.
    ''' </summary>
    Public Shared Sub Serializer_UnknownElement(sender As Object, e As XmlElementEventArgs)
      If TypeOf (e.ObjectBeingDeserialized) Is ucDataExplorer.TabDefinition Then
        Dim oTabDef As ucDataExplorer.TabDefinition = CType(e.ObjectBeingDeserialized, ucDataExplorer.TabDefinition)
        Select Case e.Element.Name
          Case "Header"
            oTabDef.GetLevel(0)(0).Header = e.Element.InnerText
          Case "FieldHeaders"
            oTabDef.GetLevel(0)(0).FieldHeaders = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "Fields"
            oTabDef.GetLevel(0)(0).Fields = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "SearchFields"
            oTabDef.GetLevel(0)(0).SearchFields = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "QuickSearchFields"
            oTabDef.GetLevel(0)(0).QuickSearchFields = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "Table"
            oTabDef.GetLevel(0)(0).Table = e.Element.InnerText
          Case "SortFields"
            oTabDef.GetLevel(0)(0).SortFields = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "Icon"
            oTabDef.GetLevel(0)(0).Icon = e.Element.InnerText
          Case "Pages"
            oTabDef.GetLevel(0)(0).Pages = DeserializeArrayOfTabPages(e.Element)
          Case "StaticFilter"
            oTabDef.GetLevel(0)(0).StaticFilter = e.Element.InnerText
          Case "AddNewDesc"
            oTabDef.GetLevel(0)(0).AddNewDesc = e.Element.InnerText
          Case "AdditionalJoinCondition"
            oTabDef.GetLevel(0)(0).AdditionalJoinCondition = e.Element.InnerText
          Case "LinkTable"
            oTabDef.GetLevel(0)(0).LinkTable = e.Element.InnerText
          Case "NewRecordMessage"
            oTabDef.GetLevel(0)(0).NewRecordMessage = e.Element.InnerText
          Case "NewRecordToolTip"
            oTabDef.GetLevel(0)(0).NewRecordToolTip = e.Element.InnerText

          Case "SubHeader"
            oTabDef.GetLevel(1)(0).Header = e.Element.InnerText
          Case "SubFieldHeaders"
            oTabDef.GetLevel(1)(0).FieldHeaders = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "SubFields"
            oTabDef.GetLevel(1)(0).Fields = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "QuickSearchSubFields"
            oTabDef.GetLevel(1)(0).QuickSearchFields = ucDataExplorer.Configuration.DeserializeArrayOfString(e.Element.ChildNodes)
          Case "SubTable"
            oTabDef.GetLevel(1)(0).Table = e.Element.InnerText
          Case "SubIcon"
            oTabDef.GetLevel(1)(0).Icon = e.Element.InnerText
          Case "SubPages"
            ' SubPages is mapped only when it has text content. An empty SubPages element
            ' therefore leaves the layer-1 entry's default empty page list.
            If IsNotEmpty(e.Element.InnerText) Then
              oTabDef.GetLevel(1)(0).Pages = DeserializeArrayOfTabPages(e.Element)
            End If
          Case "StaticSubFilter"
            oTabDef.GetLevel(1)(0).StaticFilter = e.Element.InnerText
          Case "NewSubRecordMessage"
            oTabDef.GetLevel(1)(0).NewRecordMessage = e.Element.InnerText
          Case "NewSubRecordToolTip"
            oTabDef.GetLevel(1)(0).NewRecordToolTip = e.Element.InnerText

          Case "LockDataRecord"
            oTabDef.GetLevel(0)(0).LockDataRecord = MakeBool(e.Element.InnerText)
        End Select
      End If
    End Sub

    ''' <summary>
    ''' Accepts only &lt;string&gt; children, in document order, and skips XML comments. Any other
    ''' child node raises an exception, which aborts the surrounding Deserialize.
    ''' </summary>
    Private Shared Function DeserializeArrayOfString(ByVal nodes As XmlNodeList) As String()
      Dim l As New List(Of String)
      For Each oNode As XmlNode In nodes
        If TypeOf oNode Is XmlComment Then
        ElseIf oNode.Name = "string" Then
          l.Add(oNode.InnerText)
        Else
          Throw New mimevel.common.Exceptions.MimevelException("DeserializeArrayOfString: unexpected node Type: " & oNode.Name & " =>kann nicht deserialisiert werden")
        End If
      Next
      Return l.ToArray
    End Function

    ''' <summary>
    ''' The page descriptors of a flat Pages or SubPages element, read as the Pages of a tab level,
    ''' so they take the same form (and Include, Import, ShowCondition) as there.
    ''' </summary>
    Private Shared Function DeserializeArrayOfTabPages(ByVal oElement As XmlElement) As ucDataExplorer.clPageList
      ' The xsi namespace is declared on the wrapper so that xsi:type attributes on the copied
      ' descriptor elements still resolve once the inner XML is cut out of its original document.
      Dim strXml As String = "<TabLevel xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema""><Pages>" & oElement.InnerXml & "</Pages></TabLevel>"
      Return CType(GetSerializerFull(GetType(ucDataExplorer.TabLevel)).Deserialize(New IO.StringReader(strXml)), ucDataExplorer.TabLevel).Pages
    End Function

    ''' <summary>
    ''' Serializer for a configuration whose root is a bare list of tab definitions. Its type list
    ''' has no MenuDefinition, web-form descriptor or filter item types, unlike
    ''' oAdditionalXmlSerializationTypes, so those cannot be read in this format.
    ''' </summary>
    Private Shared Function GetSerializerTabs() As XmlSerializer
      Dim arrTypes As Type() = {GetType(ucDataExplorer.TabDefinition),
                                GetType(ucDataExplorer.TabLevel),
                                GetType(mdFieldmap.JoinMapEntry),
                                GetType(ucDataExplorer.clPageList),
                                GetType(ucDataExplorer.clPageList.clPageDescriptorCustomForm),
                                GetType(ucDataExplorer.clPageList.clPageDescriptorCustomFormSet),
                                GetType(ucDataExplorer.clPageList.clPageDescriptorMasterDetail),
                                GetType(ucDataExplorer.clPageList.clPageDescriptorRandomForm),
                                GetType(ucDataExplorer.clPageList.clPageDescriptorStack)}

      Return GetCachedXmlSerializer(GetType(List(Of ucDataExplorer.TabDefinition)),
                                    arrTypes,
                                    Sub(oSerializer As XmlSerializer)
                                      AddHandler oSerializer.UnknownElement, AddressOf Serializer_UnknownElement
                                      AddHandler oSerializer.UnknownAttribute, AddressOf Serializer_UnknownAttribute
                                    End Sub)
    End Function

    Public Shared Function Deserialize(ByVal strXML As String) As ucDataExplorer.Configuration
      ' Placeholder expansion runs on the raw text before any parsing, so rows found by a
      ' TabDefinitions tag become ordinary tab definitions for the serializer.
      strXML = PreProcessXML(strXML)
      ' The text must carry an XML declaration with an encoding attribute; without one,
      ' Matches(...)(0) raises an out-of-range exception. An encoding name the platform does not
      ' know falls back to UTF-8 after logging.
      Dim strEncoding As String = Regex.Matches(strXML, "encoding=""(.*?)""")(0).Groups(1).Value
      Dim p_oEncoding As Encoding
      Try
        p_oEncoding = Encoding.GetEncoding(strEncoding)
      Catch ex As Exception
        LogException("ucDataExplorer.Deserialize bei GetEncoding für Encoding " & strEncoding, ex)
        p_oEncoding = Encoding.UTF8
      End Try
      ' The string is encoded with the declared encoding so the bytes match the declaration the
      ' serializer reads from the stream.
      Dim srStream As New IO.MemoryStream(p_oEncoding.GetBytes(strXML))

      Dim oResult As ucDataExplorer.Configuration = Nothing
      ' Text containing ArrayOfTabDefinition anywhere is read as a bare tab list. It is wrapped in
      ' a Configuration with no menus and no Config element.
      If strXML.Contains("ArrayOfTabDefinition") Then
        oResult = New ucDataExplorer.Configuration With {
          .Tabs = CType(GetSerializerTabs().Deserialize(srStream), List(Of ucDataExplorer.TabDefinition))
        }
      Else
        oResult = CType(GetSerializerFull().Deserialize(srStream), ucDataExplorer.Configuration)
      End If

      'Zeilen mit TabLayer>=0 aber ohne Table, löschen
      For Each oTabDef As ucDataExplorer.TabDefinition In oResult.Tabs
        For nL As Integer = oTabDef.RealLevels.GetUpperBound(0) To 0 Step -1
          For nR As Integer = oTabDef.RealLevels(nL).GetUpperBound(0) To 0 Step -1
            If oTabDef.RealLevels(nL)(nR) IsNot Nothing AndAlso String.IsNullOrEmpty(oTabDef.RealLevels(nL)(nR).Table) Then
              Array.Resize(oTabDef.RealLevels, nR)
            End If
          Next
        Next
      Next


      Return oResult
    End Function

    ''' <summary>
    ''' Serializes the whole configuration, menus and raw Config element included, with the full
    ''' serializer.
    ''' </summary>
    Public Function GetXML() As String
      Dim sw As New IO.StringWriter
      GetSerializerFull.Serialize(sw, Me)
      ' StringWriter always declares utf-16. Rewriting that to Windows-1252 makes Deserialize
      ' encode the text with that code page instead of utf-16, because Deserialize picks its
      ' encoding from the declaration.
      Return Replace(sw.ToString, "utf-16", "Windows-1252")
    End Function

    ''' <summary>
    ''' Expands each TabDefinitions tag into one copy of a stored template per query row. The tag
    ''' must carry TabDefinition (the template form ID), Filter (a tag-handler filter selecting
    ''' rows) and ReplaceFields. A tag missing any of the three is left in the text unchanged.
    ''' </summary>
    Private Shared Function PreProcessXML(ByVal strXML As String) As String
      ' The greedy .* stays on one line because '.' does not match a newline. Two tags on the same
      ' line therefore become one match, which XDocument.Parse then rejects. The matched text must
      ' be a self-contained element, such as a self-closing tag, for Parse to succeed.
      Dim oTabDefRegEx As New Regex("\<TabDefinitions .*\>")
      For Each m As Match In oTabDefRegEx.Matches(strXML)
        Dim doc As XDocument = XDocument.Parse(m.Value)
        If doc.Root.Attribute("TabDefinition") IsNot Nothing AndAlso
           doc.Root.Attribute("Filter") IsNot Nothing AndAlso
           doc.Root.Attribute("ReplaceFields") IsNot Nothing Then

          Dim strTabDefinition As String = doc.Root.Attribute("TabDefinition").Value
          Dim strFilter As String = doc.Root.Attribute("Filter").Value
          Dim arrReplaceFields As String() = doc.Root.Attribute("ReplaceFields").Value.Split(",", StringSplitOptions.None)

          Dim oResultRows As clDataEngine.clGetListData = Nothing
          Dim strXmlTemplate As String = String.Empty
          Using oDataBlock As clDataBlock = clDataBlockPool.Acquire("ucDataExplorer:PreProcessXML")
            Dim oFilterTag As New clTagHandler(strFilter)

            ' Runs the filter as a list query and keeps the rows for the replacement loop.
            oResultRows = New clDataListFactory(oDataBlock, oFilterTag, Nothing, "TabDefFiltered").Query

            Using oDataBlock2 As clDataBlockPool.Lease = clDataBlockPool.Acquire("ucDataExplorer.Serializer_UnknownAttribute")
              oDataBlock2.DataBlock.GetRow(New clRowIdentifier(strTabDefinition, CF.Table.DefaultOwner(), CF.Table), False, False)
              strXmlTemplate = mdCustomForm.GetCustomForm(oDataBlock2.DataBlock, strTabDefinition).XML
            End Using
          End Using

          Dim oReplacedXmls As New List(Of String)
          ' For ReplaceFields "ID:=AB1", each row's AB1 value replaces every "$ID" in its copy of
          ' the template. An entry without ":=", an output field unknown to the field map, or an
          ' empty value leaves that placeholder unreplaced.
          For Each oRow As clRowData In oResultRows.Rows
            Dim strReplaced As String = strXmlTemplate
            For Each strReplaceField As String In arrReplaceFields
              If strReplaceField.Contains(":=") Then
                Dim strIn As String = strReplaceField.Split(":=", StringSplitOptions.None)(0)
                Dim strOut As String = strReplaceField.Split(":=", StringSplitOptions.None)(1)
                Dim strValue As String = Nothing
                If mdGlobals.FieldMap.ContainsKey(strOut) Then
                  strValue = oRow.FieldData(strOut).ValueString
                End If
                If IsNotEmpty(strValue) Then
                  strReplaced = strReplaced.RegexReplace("\$" & strIn, strValue)
                End If
              End If
            Next
            ' Each copy loses its XML declaration so that the joined copies can sit inside the
            ' surrounding document. The tag's text is then replaced by all copies joined with
            ' CRLF; zero rows replaces it with an empty string.
            Dim strTmp As String = strReplaced.RegexReplace("\<\?xml.*\?\>", "")
            oReplacedXmls.Add(strTmp)
          Next

          'result contactanated
          strXML = strXML.Replace(m.Value,
                                  String.Join(vbCrLf,
                                              oReplacedXmls.ToArray))
        End If
      Next
      Return strXML
    End Function


  End Class

  ''' <summary>
  ''' Tab page for one TabDefinition. It owns an optional filter tree and one data pane per
  ''' tab-level slot, and it records the last selected record per slot. Its panes are added to a
  ''' panel owned by the explorer, not to the page, and are switched by z-order.
  ''' </summary>
  Public Class ucDataExplorerTab
    Inherits TabPage

    Public WithEvents FilterTree As ucFilterTree
    Public TabDef As ucDataExplorer.TabDefinition
    Public IsActive As Boolean = False
    Private moSelectedItem As clRowIdentifier
    Private mbFirstTimeInitDone As Boolean = False

    ''' <summary>
    ''' Jagged arrays indexed [layer][position], with 11 layer slots (0 to 10), so a definition with
    ''' more layers would index past them. Inner arrays are created and grown lazily as positions
    ''' are used.
    ''' </summary>
    Public SelectedItemLevels(10)() As clRowIdentifier
    Public DataPaneLevels(10)() As ucDataPane

    Public ActiveDataPane As ucDataPane
    Public DataExplorer As ucDataExplorer = Nothing

    ' Referenz auf das PanelDataPane im main form, da wir die Datapanes da einklinken
    Private moPanelDataPane As Panel

    Public Delegate Sub ItemDeSelectingEventHandler(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier)

    Public Event ItemDeSelecting As ItemDeSelectingEventHandler

    Public Delegate Sub ItemSelectedEventHandler(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier)

    Public Event ItemSelected As ItemSelectedEventHandler

    Public ReadOnly Property SelectedRootLevelItem() As clRowIdentifier
      Get
        ' Creates the one-slot root array on first access, so the property returns Nothing instead
        ' of failing before any selection.
        If SelectedItemLevels(0) Is Nothing Then ReDim SelectedItemLevels(0)(0)
        Return SelectedItemLevels(0)(0)
      End Get
    End Property

    Public Property SelectedItem() As clRowIdentifier
      Get
        Return moSelectedItem
      End Get
      Set(ByVal Value As clRowIdentifier)
        ' Value must not be Nothing because its table is read. A record of the root table is
        ' stored only at [0][0]. Any other table is stored at every deeper slot whose level uses
        ' that table, growing the inner array as needed.
        moSelectedItem = Value
        If Value.Table.TableID = TabDef.RealLevels(0)(0).Table Then
          If SelectedItemLevels(0) Is Nothing Then ReDim SelectedItemLevels(0)(0)
          SelectedItemLevels(0)(0) = Value
        Else
          For n As Integer = 1 To TabDef.RealLevels.Length - 1
            For m As Integer = 0 To TabDef.RealLevels(n).Length - 1
              If TabDef.RealLevels(n)(m) IsNot Nothing AndAlso Value.Table.TableID = TabDef.RealLevels(n)(m).Table Then
                If SelectedItemLevels(n) Is Nothing Then ReDim SelectedItemLevels(n)(0)
                If SelectedItemLevels(n).Length <= m Then ReDim Preserve SelectedItemLevels(n)(m)
                SelectedItemLevels(n)(m) = Value
              End If
            Next
          Next
        End If
      End Set
    End Property

    ''' <summary>
    ''' Builds every data pane up front, hidden behind each other in the shared panel, so a
    ''' selection change only needs to bring the right one to front. With ShowFilterTree off,
    ''' FilterTree stays Nothing.
    ''' </summary>
    Public Sub New(ByVal oTabDef As ucDataExplorer.TabDefinition, ByVal oDataBlock As clDataBlock, ByVal oPanelDataPane As Panel, ByVal oDataExplorer As ucDataExplorer, ByVal arrTabs As ucDataExplorer.Configuration, ByVal oRowStyler As ucDataGridView.RowStylerDelegate, Optional bInitialFill As Boolean = True)
      TabDef = oTabDef
      Me.Text = _T(oTabDef.Text)

      If TabDef.ShowFilterTree Then
        FilterTree = New ucFilterTree(oDataBlock)
        FilterTree.InitTree(oTabDef.RealLevels, arrTabs, oRowStyler, bInitialFill)
        If oTabDef.PopUpField <> "" Then
          FilterTree.InitFilterPopup(oTabDef.PopUpKeyField, oTabDef.PopUpField, oTabDef.PopUpFilterField)
        End If
        FilterTree.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        FilterTree.Visible = False
      End If
      moPanelDataPane = oPanelDataPane

      DataExplorer = oDataExplorer

      'Datapanes wegen Selchange generieren und initialisieren, erst einmal noch nicht anzeigen lassen
      For nLevels As Integer = 0 To TabDef.RealLevels.Length - 1
        ' Empty slots (Nothing) left by TabLevelOrder padding get no pane, so DataPaneLevels keeps
        ' Nothing there as well.
        For nPanesPos As Integer = 0 To TabDef.RealLevels(nLevels).Length - 1
          If oTabDef.RealLevels(nLevels)(nPanesPos) Is Nothing Then Continue For
          ' A level without a Name gets "<tab text>/<table friendly name>". The name is written
          ' back into the definition itself.
          If String.IsNullOrEmpty(oTabDef.RealLevels(nLevels)(nPanesPos).Name) Then
            oTabDef.RealLevels(nLevels)(nPanesPos).Name = oTabDef.Text & "/" & oTabDef.RealLevels(nLevels)(nPanesPos).GetTable.FriendlyName
          End If
          If DataPaneLevels(nLevels) Is Nothing Then ReDim DataPaneLevels(nLevels)(0)

          'DatapanePos auf richtigen lenght bringen
          If DataPaneLevels(nLevels).Length <= nPanesPos Then ReDim Preserve DataPaneLevels(nLevels)(nPanesPos)

          'zuerst das ganz obere datapane lazy fill disablen, damit wir es unten wieder komplett initialisieren
          If nLevels = 0 AndAlso
             nPanesPos = 0 AndAlso
             oTabDef.RealLevels(nLevels)(nPanesPos).EnableLazyFill Then
            oTabDef.RealLevels(nLevels)(nPanesPos).EnableLazyFill = False
          End If

          ' Each pane joins the panel's Controls with Dock Fill, so all panes overlap and the last
          ' one added starts on top until ShowDataPane reorders them.
          DataPaneLevels(nLevels)(nPanesPos) = New ucDataPane(oTabDef.RealLevels(nLevels)(nPanesPos), oDataBlock, oDataExplorer)
          DataPaneLevels(nLevels)(nPanesPos).Dock = DockStyle.Fill
          oPanelDataPane.Controls.Add(DataPaneLevels(nLevels)(nPanesPos))
        Next
      Next
    End Sub

    Private Sub FilterTree_ItemDeSelecting(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier) Handles FilterTree.ItemDeSelecting
      RaiseEvent ItemDeSelecting(Sender, e)
    End Sub

    ''' <summary>
    ''' SelectedItem follows every intermediate selection. The outward ItemSelected, which leads to
    ''' UpdateUI, fires only on the final update.
    ''' </summary>
    Private Sub FilterTree_ItemSelected(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier, bFinalUpdate As Boolean) Handles FilterTree.ItemSelected
      SelectedItem = e
      If bFinalUpdate Then RaiseEvent ItemSelected(Sender, e)
    End Sub

    ''' <summary>
    ''' Scans all slots and keeps the last pane whose level table equals the identifier's table, so
    ''' a deeper or later slot wins when a table appears twice. An unmatched table triggers an
    ''' assertion and falls back to the root pane. A Nothing identifier returns Nothing and leaves
    ''' ActiveDataPane unchanged.
    ''' </summary>
    Public Function ShowDataPane(ByVal ri As clRowIdentifier) As ucDataPane
      If ri Is Nothing Then Return Nothing
      Dim NewActiveDataPane As ucDataPane = Nothing
      For nLevels As Integer = 0 To TabDef.RealLevels.Length - 1
        For nPanesPos As Integer = 0 To TabDef.RealLevels(nLevels).Length - 1
          If DataPaneLevels(nLevels)(nPanesPos) IsNot Nothing AndAlso TabDef.RealLevels(nLevels)(nPanesPos).Table = ri.Table.TableID Then
            NewActiveDataPane = DataPaneLevels(nLevels)(nPanesPos)
          End If
        Next
      Next
      If NewActiveDataPane Is Nothing Then
        System.Diagnostics.Trace.Assert(False, "ShowDataPane Aufruf mit falschem Identifier (Tabelle): ri=" & ri.FullID & ", TabDef.Table=" & TabDef.RealLevels(0)(0).Table & If(TabDef.RealLevels.GetUpperBound(0) > 0, " TabDef.SubTable=" & TabDef.RealLevels(1)(0).Table, ""))
        NewActiveDataPane = DataPaneLevels(0)(0)
      End If

      ActiveDataPane = NewActiveDataPane
      ActiveDataPane.BringToFront()
      Return ActiveDataPane
    End Function

    Public Sub Fill(ByVal oIdentifier As clRowIdentifier, Optional bNew As Boolean = False)
      Using frmIndeterminatedProgress.ShowProgress(DataExplorer.MainForm)
        Using mdTracer.TraceTimed("ucDataExplorerTab.Fill", Text & " " & If(oIdentifier IsNot Nothing, oIdentifier.ToString(), ""))
          ' Column sizing runs once, on the first Fill, after the tree has been populated.
          If Not mbFirstTimeInitDone Then
            mbFirstTimeInitDone = True
            FilterTree.ResizeColumnsToFit()
          End If

          SelectedItem = oIdentifier
          If ActiveDataPane IsNot Nothing Then
            ' An identifier without a key, as used when a tab opens with nothing selected, leaves
            ' the pane visible but disabled. The tab's own EnableLazyFill setting is passed down
            ' to the pane's fill.
            ActiveDataPane.Enabled = oIdentifier.Key IsNot Nothing
            ActiveDataPane.Fill(oIdentifier, TabDef.EnableLazyFill, bNew)
          End If
        End Using 'Tracer
      End Using 'ProgressToken
    End Sub

    ''' <summary>
    ''' Unloads the pages of every pane. The panes remain in the shared panel; UnloadDataPanes
    ''' removes the handlers wired to them.
    ''' </summary>
    Public Sub KillObject()
      ActiveDataPane = Nothing

      For Each aDPLevels As ucDataPane() In DataPaneLevels
        If aDPLevels IsNot Nothing Then
          For Each oDP As ucDataPane In aDPLevels
            If oDP IsNot Nothing Then
              oDP.UnloadPages()
            End If
          Next
        End If
      Next

    End Sub

    Public Sub SetInitialFocus()
      FilterTree.SetInitialFocus()
    End Sub

    Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
      MyBase.ScaleControl(factor, specified)
    End Sub

  End Class

  ''' <summary>
  ''' Serializable list of page descriptors. Each descriptor holds configuration only and creates
  ''' its form in GetPage. GetScriptItems names the custom-form rows the page draws on, and Dispose
  ''' releases anything the descriptor keeps.
  ''' </summary>
  Public Class clPageList
    Inherits List(Of ucDataExplorer.clPageList.clPageDescriptor)

    Public MustInherit Class clPageDescriptor
      Public Name As String
      Public CustomForm As String
      Public Caption As String
      Public RequiredSetting As String
      ''' <summary>
      ''' Defaults to True and is copied into the created form by every GetPage below.
      ''' </summary>
      Public EnableLazyFill As Boolean = True
      Public ShowCondition As String
      Public MustOverride Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
      Public MustOverride Function GetScriptItems() As clRowIdentifier()
      Public MustOverride Sub Dispose()
    End Class

    Public Class clPageDescriptorMasterDetail
      Inherits clPageList.clPageDescriptor

      Public Table As String
      Public LinkTable As String
      Public ListFields As String
      Public SortFields As String
      Public ConstantValues As String
      Public ActiveClause As String
      Public WhereClause As String
      ''' <summary>
      ''' A value of -1 in QueryLimit or MaxRows is passed through to the form unchanged, as the
      ''' default. Mode is an integer in the XML and is cast to the master-detail mode enumeration
      ''' in GetPage.
      ''' </summary>
      Public QueryLimit As Integer = -1
      Public ShowWholeTable As Boolean
      Public Icon As String
      Public ReadOnlyMode As Boolean = False
      Public AllowAddNew As Boolean = True
      Public AllowDelete As Boolean = True
      Public MaxRows As Integer = -1
      Public Mode As Integer = 1
      Public FilterOptions() As clMultiRowControlFilterItem
      Public ColumnConfig As String
      Public ColumnsName As String

      Public Sub New()
      End Sub

      Public Sub New(strName As String,
                     strCaption As String,
                     strCustomForm As String,
                     oTable As String,
                     strListFields As String,
                     strSortField As String,
                     strWhereClause As String,
                     strConstantValues As String,
                     bShowWholeTable As Boolean,
                     strIcon As String,
                     Optional strActiveClause As String = Nothing,
                     Optional nQueryLimit As Integer = -1)
        Me.Name = strName
        Me.Caption = strCaption
        Me.CustomForm = strCustomForm
        Me.Table = oTable
        Me.ListFields = strListFields
        Me.SortFields = strSortField
        Me.WhereClause = strWhereClause
        Me.ConstantValues = strConstantValues
        Me.ShowWholeTable = bShowWholeTable
        Me.Icon = strIcon
        Me.ActiveClause = strActiveClause
        Me.QueryLimit = nQueryLimit
      End Sub

      Public Overrides Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
        ' Unlike the custom-form descriptor, the lazy-load argument is passed through unchanged
        ' and is not combined with this descriptor's EnableLazyFill.
        Return New frmMasterDetail(oDataExplorer, Caption, CustomForm, Table, ListFields, SortFields, WhereClause, LinkTable, ConstantValues, ShowWholeTable, ReadOnlyMode, AllowAddNew, AllowDelete, CType(Mode, ucMasterDetail.enMasterDetailMode), bEnableLazyLoad, MaxRows, ActiveClause, QueryLimit, FilterOptions, ColumnConfig, ColumnsName) With {.Name = Name, .EnableLazyFill = EnableLazyFill}
      End Function

      Public Overrides Sub Dispose()
      End Sub

      Public Overrides Function GetScriptItems() As clRowIdentifier()
        Return {New clRowIdentifier(CustomForm, CF.Table)}
      End Function

    End Class

    Public Class clPageDescriptorCustomForm
      Inherits clPageList.clPageDescriptor

      Public ConstantValues As String

      Public Sub New()
      End Sub

      Public Sub New(ByVal strName As String, ByVal strCaption As String, ByVal strCustomForm As String, Optional ByVal strConstantValues As String = Nothing)
        Me.Name = strName
        Me.CustomForm = strCustomForm
        Me.Caption = strCaption
        Me.ConstantValues = strConstantValues
      End Sub

      Public Overrides Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
        ' Forms whose ID starts with "Case_" require the case-management license check. Without
        ' it, GetPage returns Nothing, and callers must handle a missing page.
        If CustomForm.StartsWith("Case_") AndAlso Not mdLicense.LicenseCheckPositive(mdLicense.enLicenseTask.StartIxbeRenCaseManagement) Then
          Return Nothing
        End If
        ' Lazy loading is used only when both the caller asks for it and this descriptor allows
        ' it.
        Return New frmCustomForm(oDataExplorer, Caption, CustomForm, bEnableLazyLoad AndAlso EnableLazyFill) With {.Name = Name, .EnableLazyFill = EnableLazyFill, .ConstantValues = ConstantValues}
      End Function

      Public Overrides Sub Dispose()
      End Sub

      Public Overrides Function GetScriptItems() As clRowIdentifier()
        Return {New clRowIdentifier(CustomForm, CF.Table)}
      End Function

    End Class

    Public Class clPageDescriptorCustomFormSet
      Inherits clPageList.clPageDescriptor

      Public Sub New()
      End Sub

      Public Sub New(ByVal strName As String, ByVal strCaption As String, ByVal strCustomForm As String)
        Me.Name = strName
        Me.CustomForm = strCustomForm
        Me.Caption = strCaption
      End Sub

      Public Overrides Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
        Return New frmCustomFormSet(oDataExplorer, Caption, CustomForm) With {.EnableLazyFill = EnableLazyFill, .Name = Name}
      End Function

      Public Overrides Sub Dispose()
      End Sub

      Public Overrides Function GetScriptItems() As clRowIdentifier()
        Return {New clRowIdentifier(CustomForm, CF.Table)}
      End Function

    End Class

    ''' <summary>
    ''' Creates a hard-coded form class chosen by FormTypeName and caches it, so repeated GetPage
    ''' calls return the same instance until Dispose. A form handed to the constructor is used as
    ''' the cache directly.
    ''' </summary>
    Public Class clPageDescriptorRandomForm
      Inherits clPageList.clPageDescriptor

      Public ListFields As String
      Public SortFields As String
      Public FormTypeName As String
      Private moForm As frmDataPaneForm

      Public Sub New()
      End Sub

      Public Sub New(ByVal strName As String, ByVal strCaption As String, ByVal strTypeName As String)
        Me.moForm = Nothing
        Me.Name = strName
        Me.FormTypeName = strTypeName
        Me.Caption = strCaption
      End Sub

      Public Sub New(ByVal strName As String, ByVal strCaption As String, ByVal oForm As frmDataPaneForm)
        Me.moForm = oForm
        Me.Name = strName
        Me.FormTypeName = TypeName(oForm)
        Me.Caption = strCaption
      End Sub

      Public Function Form() As frmDataPaneForm
        Return Me.moForm
      End Function

      Public Overrides Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
        ' Creation happens only when nothing is cached. An unknown type name shows an error and
        ' returns Nothing, and the next call tries again.
        If moForm Is Nothing Then
          Select Case Me.FormTypeName
            Case "frmAddressRoles"
              moForm = New frmAddressRoles(oDataExplorer)
              If Not String.IsNullOrEmpty(Me.ListFields) Then
                CType(moForm, frmAddressRoles).ListFields = Me.ListFields
              End If
              If Not String.IsNullOrEmpty(Me.SortFields) Then
                CType(moForm, frmAddressRoles).SortFields = Me.SortFields
              End If
            Case "frmAdresseRollen"
              moForm = New frmAdresseRollen(oDataExplorer)
              If Not String.IsNullOrEmpty(Me.ListFields) Then
                CType(moForm, frmAdresseRollen).ListFields = Me.ListFields
              End If
              If Not String.IsNullOrEmpty(Me.SortFields) Then
                CType(moForm, frmAdresseRollen).SortFields = Me.SortFields
              End If
            Case "frmBerichtAbfrage"
              moForm = New frmBerichtAbfrage(oDataExplorer)
              ' The report-query form follows field changes through the explorer passed on the
              ' first call; later calls reuse that form and its subscription.
              AddHandler oDataExplorer.EA_Changed, AddressOf CType(moForm, frmBerichtAbfrage).ReportFieldChanged
            Case "frmBerichtEntwurf"
              moForm = New frmBerichtEntwurf(oDataExplorer)
            ' Both names create the same form class.
            Case "frmVertragEreignisse", "frmKundeEreignisse"
              moForm = New frmVertragEreignisse(oDataExplorer)
            Case "frmVertragAllgemein"
              moForm = New frmVertragAllgemein(oDataExplorer)
              If Not String.IsNullOrEmpty(Me.ListFields) Then
                CType(moForm, frmVertragAllgemein).ListFields = Me.ListFields
              End If
              If Not String.IsNullOrEmpty(Me.SortFields) Then
                CType(moForm, frmVertragAllgemein).SortFields = Me.SortFields
              End If
            Case "frmVertragWerte"
              moForm = New frmVertragWerte(oDataExplorer)
              If Not String.IsNullOrEmpty(Me.ListFields) Then
                CType(moForm, frmVertragWerte).ListFields = Me.ListFields
              End If
              If Not String.IsNullOrEmpty(Me.SortFields) Then
                CType(moForm, frmVertragWerte).SortFields = Me.SortFields
              End If
            Case "frmVertragProvision"
              moForm = New frmVertragProvision(oDataExplorer)
              If Not String.IsNullOrEmpty(Me.ListFields) Then
                CType(moForm, frmVertragProvision).ListFields = Me.ListFields
              End If
              If Not String.IsNullOrEmpty(Me.SortFields) Then
                CType(moForm, frmVertragProvision).SortFields = Me.SortFields
              End If
            Case "frmVertragAuswertungen"
              moForm = New frmVertragAuswertungen(oDataExplorer)

            Case "frmMitarbeiterStruktur"
              moForm = New frmMitarbeiterStruktur(oDataExplorer)
            Case "frmMitarbeiterAuswertungen"
              moForm = New frmMitarbeiterAuswertungen(oDataExplorer)
            Case "frmFondsAnteilspreise"
              moForm = New frmFondsAnteilspreise(oDataExplorer)
            Case "frmSaldoConfigurator"
              moForm = New frmSaldoConfigurator(oDataExplorer)
            Case "frmCampaign"
              moForm = New frmCampaign(oDataExplorer)
            Case "frmFondsCalculation"
              moForm = New frmFondsCalculation(oDataExplorer)
            Case "frmWebDocuments"
              moForm = New frmWebDocuments(oDataExplorer)
            Case "frmPlanEingabe"
              moForm = New frmPlanEingabe(oDataExplorer)
            Case "frmMarketing"
              moForm = New frmMarketing(oDataExplorer)
            Case "frmEreignisse"
              moForm = New frmEreignisse(oDataExplorer)
            Case "frmMandatorStruktur"
              moForm = New frmMandatorStruktur(oDataExplorer)
            Case "frmCMSManager"
              moForm = New frmCMSManager(oDataExplorer)
            Case Else
              mdTools.ShowError(_TF("Die Form '{0}' ist nicht definiert!", Me.FormTypeName))
          End Select
        End If
        ' EnableLazyFill is copied on every call, so a changed descriptor setting reaches the
        ' cached form too.
        If moForm IsNot Nothing Then moForm.EnableLazyFill = Me.EnableLazyFill
        Return moForm
      End Function

      ''' <summary>
      ''' Disposes the cached form and clears it, so a later GetPage creates a fresh one.
      ''' </summary>
      Public Overrides Sub Dispose()

        If moForm IsNot Nothing Then
          moForm.Dispose()
          moForm = Nothing
        End If
      End Sub

      Public Overrides Function GetScriptItems() As clRowIdentifier()
        Return {}
      End Function

    End Class

    Public Class clPageDescriptorWebForm
      Inherits clPageList.clPageDescriptor

      Public Sub New()
      End Sub

      Public Sub New(ByVal strName As String, ByVal strCaption As String, ByVal strCustomForm As String)
        Me.Name = strName
        Me.CustomForm = strCustomForm
        Me.Caption = strCaption
      End Sub

      Public Overrides Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
        Return New frmWebForm(oDataExplorer, Me.Caption, Me.CustomForm) With {.Name = Name, .EnableLazyFill = EnableLazyFill}
      End Function

      Public Overrides Sub Dispose()
      End Sub

      Public Overrides Function GetScriptItems() As clRowIdentifier()
        Return {New clRowIdentifier(CustomForm, CF.Table)}
      End Function

    End Class

    ''' <summary>
    ''' Groups nested descriptors into one stacked page. Dispose and GetScriptItems recurse through
    ''' the nested list, so a stack of stacks is handled at any depth.
    ''' </summary>
    Public Class clPageDescriptorStack
      Inherits clPageList.clPageDescriptor

      Public Pages As New clPageList

      Public Sub New()
      End Sub

      Public Sub New(ByVal strName As String, ByVal strCaption As String, ParamArray arrPages() As ucDataExplorer.clPageList.clPageDescriptor)
        Me.Name = strName
        Me.Caption = strCaption
        Me.Pages.AddRange(arrPages)
      End Sub

      Public Overrides Function GetPage(ByVal oDataExplorer As ucDataExplorer, Optional bEnableLazyLoad As Boolean = False) As frmDataPaneForm
        ' The whole nested list goes to the stack form, which receives the same lazy-load flag.
        Return New frmDataPaneStack(oDataExplorer, Name, Pages, bEnableLazyLoad) With {.Name = Name, .EnableLazyFill = EnableLazyFill}
      End Function

      Public Overrides Sub Dispose()
        For Each p As ucDataExplorer.clPageList.clPageDescriptor In Pages
          p.Dispose()
        Next
        Pages.Clear()
      End Sub

      Public Overrides Function GetScriptItems() As clRowIdentifier()
        Dim oResult As New List(Of clRowIdentifier)()
        For Each oPage As ucDataExplorer.clPageList.clPageDescriptor In Pages
          oResult.AddRange(oPage.GetScriptItems())
        Next
        Return oResult.ToArray
      End Function

    End Class

  End Class

  ''' <summary>
  ''' Event argument that carries a form to be shown; the ProgId attribute exposes the class to COM
  ''' under that name.
  ''' </summary>
  <ProgId("ShowFormEventArgs_NET.ShowFormEventArgs")> Public NotInheritable Class ShowFormEventArgs
    Inherits EventArgs
    Public frm As Form

    Public Sub New(ByVal frm As Form)
      MyBase.New()
      Me.frm = frm
    End Sub
  End Class

  ''' <summary>
  ''' One explorer tab. Levels is the serialized flat list of table levels, and RealLevels arranges
  ''' them into layers and positions. Index is set by InitTree, and DataExplorer links the
  ''' definition back to the control for IsVisible.
  ''' </summary>
  Public Class TabDefinition
    Private DataExplorer As ucDataExplorer
    Public Index As Integer
    Public Name As String
    Public Version As String
    Public Text As String
    Public Levels As ucDataExplorer.TabLevel() = {New ucDataExplorer.TabLevel()}
    Private mRealLevels As ucDataExplorer.TabLevel()() = Nothing
    Public PopUpKeyField As String = Nothing
    Public PopUpField As String = Nothing
    Public PopUpFilterField As String = Nothing
    Public IsDefault As Boolean = False
    Public EnableLazyFill As Boolean = True
    Public ShowFilterTree As Boolean = True
    Public SearchIcon As String = ""
    Public SearchTable As String = ""

    Public Sub SetDataExplorer(ByVal oDE As ucDataExplorer)
      DataExplorer = oDE
    End Sub

    ''' <summary>
    ''' Returns each layer's table IDs, with Nothing for empty slots.
    ''' </summary>
    Public Function CurrentTables() As String()()
      Return RealLevels.Select(Function(l) l.Select(Function(oSameLevel) If(oSameLevel IsNot Nothing, oSameLevel.Table, Nothing)).ToArray).ToArray
    End Function

    Public Function Tables() As String()
      Dim lstTables As New List(Of String)
      Dim arrTables As String()() = CurrentTables()
      For n As Integer = 0 To arrTables.Length - 1
        lstTables.AddRange(arrTables(n))
      Next
      ' Except removes the Nothing entries, because the one-element array holds a single Nothing,
      ' and also drops duplicate IDs, since Except returns distinct values.
      Return lstTables.Except(New String(0) {}).ToArray
    End Function

    ''' <summary>
    ''' Built once from Levels and cached. A level with TabLayer &lt; 0 goes into the next automatic
    ''' layer: the k-th such level goes to layer k. A level with an explicit layer takes slot
    ''' TabLevelOrder, padded with Nothing, or is appended. Example: A(-1), B(-1), C(layer 1, order
    ''' 2) gives [[A],[B,Nothing,C]]. Insert needs TabLayer no larger than the current layer count,
    ''' so skipping a layer number raises an exception. Once cached, later assignments to Levels are
    ''' not reflected.
    ''' </summary>
    Friend ReadOnly Property RealLevels() As ucDataExplorer.TabLevel()()
      Get
        If mRealLevels Is Nothing Then
          Dim lstLayers As New List(Of List(Of ucDataExplorer.TabLevel))
          Dim nAutoLayer As Integer = 0
          For Each oLevel As ucDataExplorer.TabLevel In Levels
            If oLevel.TabLayer < 0 Then
              If lstLayers.Count <= nAutoLayer Then
                lstLayers.Insert(nAutoLayer, New List(Of ucDataExplorer.TabLevel))
              End If
              lstLayers(nAutoLayer).Add(oLevel)
              nAutoLayer += 1
            Else
              If lstLayers.Count <= oLevel.TabLayer Then
                lstLayers.Insert(oLevel.TabLayer, New List(Of ucDataExplorer.TabLevel))
              End If
              If oLevel.TabLevelOrder > -1 Then
                While lstLayers(oLevel.TabLayer).Count <= oLevel.TabLevelOrder
                  lstLayers(oLevel.TabLayer).Add(Nothing)
                End While
                lstLayers(oLevel.TabLayer)(oLevel.TabLevelOrder) = oLevel
              Else
                lstLayers(oLevel.TabLayer).Add(oLevel)
              End If
            End If
          Next
          Me.mRealLevels = lstLayers.Select(Function(lstLayer) lstLayer.Select(Function(oLayerLevel) oLayerLevel).ToArray).ToArray
        End If
        Return mRealLevels
      End Get
    End Property

    ''' <summary>
    ''' Grows mRealLevels to n + 1 layers and gives layer n a single fresh TabLevel. Layers skipped
    ''' by the resize stay Nothing: upper bound 0 and n = 2 leaves layer 1 Nothing. Existing layers
    ''' are returned as they are.
    ''' </summary>
    Protected Friend Function GetLevel(ByVal n As Integer) As ucDataExplorer.TabLevel()
      If RealLevels.GetUpperBound(0) < n Then
        Array.Resize(mRealLevels, n + 1)
        mRealLevels(n) = {New ucDataExplorer.TabLevel()}
      End If
      Return RealLevels(n)
    End Function

    Friend ReadOnly Property IsVisible() As Boolean
      Get
        If DataExplorer Is Nothing Then
          Return False
        Else
          ' True only while the tab control's selected index equals this definition's Index.
          Return DataExplorer.tabList.SelectedIndex = Index
        End If
      End Get
    End Property

  End Class

  ''' <summary>
  ''' One table level of a tab: the table, its list and search fields, the detail pages, and
  ''' filters. TabLayer and TabLevelOrder default to -1, which RealLevels treats as automatic
  ''' placement and append respectively.
  ''' </summary>
  Public Class TabLevel
    Public Header As String
    Public Name As String
    Public Fields As String() = Nothing
    Public FieldHeaders As String() = Nothing
    Public SearchFields As String() = Nothing
    Public QuickSearchFields As String() = Nothing
    Public Table As String
    Public SortFields As String() = Nothing
    Public Icon As String = Nothing
    Public Pages As New ucDataExplorer.clPageList
    Public StaticFilter As String = Nothing
    Public AdditionalJoinCondition As String = Nothing
    Public LinkTable As String = Nothing
    Public NewRecordMessage As String = Nothing
    Public NewRecordToolTip As String = Nothing
    Public SuppressAddNew As Boolean = False
    Public AddNewDesc As String = Nothing
    Public EnableLazyFill As Boolean = True
    Public Join As mdFieldmap.JoinMapEntry = Nothing
    Public TabLevelOrder As Integer = -1
    Public TabLayer As Integer = -1
    Public LockDataRecord As Boolean = False

    ''' <summary>
    ''' Resolves the table ID through the global table map, or returns Nothing when no table is set.
    ''' </summary>
    Public Function GetTable() As mdFieldmap.TableMap.Entry
      If Table Is Nothing Then
        Return Nothing
      Else
        Return mdGlobals.TableMap(Table)
      End If
    End Function

    ''' <summary>
    ''' Disposes every page descriptor, then empties the list.
    ''' </summary>
    Public Sub Dispose()
      For Each p As ucDataExplorer.clPageList.clPageDescriptor In Pages
        p.Dispose()
      Next
      Pages.Clear()
    End Sub
  End Class

  ''' <summary>
  ''' Serializable menu entry whose defaults are a large button with the macro icon, shown
  ''' non-modally.
  ''' </summary>
  Public Class MenuDefinition
    Public Name As String
    Public Tooltip As String
    Public Text As String
    Public Form As String
    Public [Module] As String
    Public Script As String
    Public Modal As Boolean = False
    Public Icon As String = "macro"
    Public [Type] As String = "Button"
    Public Size As String = "large"
  End Class

  Public Delegate Sub ShowFormEventHandler(ByVal Sender As ucDataExplorer, ByVal frmNew As frmDataPaneForm)
  Public Event ShowForm As ShowFormEventHandler

  Public Delegate Sub StyleNodeEventHandler(ByVal Sender As ucDataExplorer, ByVal oElement As Object)
  Public Event StyleNode As StyleNodeEventHandler

  ''' <summary>
  ''' Raised at the very start of UpdateUI, before layout is suspended and panes are filled.
  ''' </summary>
  Public Delegate Sub PreUpdateUIEventHandler(ByVal Sender As ucDataExplorer, ByVal rid As clRowIdentifier, ByVal bNew As Boolean)
  Public Event PreUpdateUI As PreUpdateUIEventHandler

  Public Delegate Sub ItemSelectedEventHandler(ByVal Sender As ucDataExplorer, ByVal e As clRowIdentifier)
  Public Event ItemSelected As ItemSelectedEventHandler

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    Initialized = True
  End Sub

  Private mfrmMainForm As frmDataExplorerForm
  ''' <summary>
  ''' Scales the docking splitter's minimum first-panel size for the current display scaling right
  ''' after designer initialization.
  ''' </summary>
  Public Sub New(ByVal DataBlock As clDataBlock, ByVal frmMainForm As frmDataExplorerForm)
    MyBase.New(DataBlock)

    'This call is required by the Windows Form Designer.
    InitializeComponent()
    SplitContainerDockingForm.Panel1MinSize = mdTools.GetAutoScaledX(SplitContainerDockingForm.Panel1MinSize)
    Initialized = True
    mfrmMainForm = frmMainForm
  End Sub

  Public ReadOnly Property MainForm() As frmDataExplorerForm
    Get
      Return mfrmMainForm
    End Get
  End Property

  ''' <summary>
  ''' Fills the container minus 4-pixel padding on left, right and bottom: an 800×600 container
  ''' gives a 792×596 control at (4, 0). Anchoring on all sides keeps it sized with the container.
  ''' Focus then moves to the selected tab's filter tree.
  ''' </summary>
  Public Sub Embed(ByVal oContainer As Control)
    Padding = New Padding(4, 0, 4, 4)
    Location = New Point(Padding.Left, Padding.Top)
    Size = New Size(oContainer.Width - Padding.Horizontal, oContainer.Height - Padding.Vertical)
    oContainer.Controls.Add(Me)
    Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
    If tabList.SelectedTab IsNot Nothing Then
      DirectCast(tabList.SelectedTab, ucDataExplorerTab).SetInitialFocus()
    End If
  End Sub

  Public WithEvents ActiveTab As ucDataExplorerTab
  Private mmapTabs As New List(Of ucDataExplorerTab)
  Private mbIsDirty As Boolean = False
  Private mbShutingDown As Boolean = False
  Public CurrentTabInitialized As Boolean = False

  Public Config As ucDataExplorer.Configuration
  ''' <summary>
  ''' Docks a control in the lower panel of the docking splitter. The first distance is max(splitter
  ''' height − control height, 30): for a height of 500 and a control of 200 it is 300; for a
  ''' control of 480 it is 30. In enSecond mode the distance is recomputed after layout from the
  ''' control's original height plus the splitter thickness.
  ''' </summary>
  Public Sub ShowDockingForm(ByVal oCtrl As ucManagedControl)
    oCtrl.SuspendLayout()
    SuspendLayout()
    DockingControl = oCtrl
    SplitContainerDockingForm.SuspendLayout()
    SplitContainerDockingForm.Panel2Collapsed = False
    SplitContainerDockingForm.SplitterDistance = Max(New Integer() {CType(SplitContainerDockingForm.Height - oCtrl.Height, Integer), 30})
    oCtrl.Width = SplitContainerDockingForm.Panel2.Width
    oCtrl.Parent = SplitContainerDockingForm.Panel2
    oCtrl.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    oCtrl.Location = New Point(0, 0)
    Dim nProfileManagerHeight As Integer = oCtrl.Size.Height
    oCtrl.Size = SplitContainerDockingForm.Panel2.Size
    oCtrl.ResumeLayout(True)
    SplitContainerDockingForm.ResumeLayout(True)
    ResumeLayout(True)
    If SplitContainerDockingForm.SplitterMode = ucSplitter.enSplitMode.enSecond Then SplitContainerDockingForm.SplitterDistance = SplitContainerDockingForm.Height - (nProfileManagerHeight + SplitContainerDockingForm.SplitterThicknessY)
    SplitContainerDockingForm.RepositionPanels()
  End Sub

  Public ReadOnly Property DockingFormVisible() As Boolean
    Get
      Return Not SplitContainerDockingForm.Panel2Collapsed
    End Get
  End Property


  ''' <summary>
  ''' Setting False always clears Changes, even when already clean. DirtyChanged fires only when the
  ''' value actually changes.
  ''' </summary>
  Public Property Dirty() As Boolean
    Get
      Return mbIsDirty
    End Get
    Set(ByVal Value As Boolean)
      If Not Value Then Changes.Clear()
      If mbIsDirty <> Value Then
        mbIsDirty = Value
        RaiseEvent DirtyChanged(Me)
      End If
    End Set
  End Property

  Public Delegate Sub DirtyChangedEventHandler(ByVal Sender As ucDataExplorer)
  Public Event DirtyChanged As DirtyChangedEventHandler

  Public DockingControl As Control = Nothing

  Public RowStyler As ucDataGridView.RowStylerDelegate = Nothing

  Public EnableLazyFill As Boolean = True

  Private mbSplitterInit As Boolean = False
  Public Sub UnloadDataPanes()
    'mit erst abgleich ob Änderungen zu speichern

    NotifyBeforeSelChange()

    ' The shutdown flag makes tabList_Selecting return early while tabs are cleared below. The
    ' handlers removed here are the ones InitTree added to each pane.
    mbShutingDown = True
    For Each oTab As ucDataExplorerTab In mmapTabs
      For Each aDPLevels As ucDataPane() In oTab.DataPaneLevels
        If aDPLevels IsNot Nothing Then
          For Each oDP As ucDataPane In aDPLevels
            If oDP IsNot Nothing Then
              RemoveHandler oDP.ShowForm, AddressOf DataPane_ShowForm
              RemoveHandler oDP.Expand, AddressOf DataPane_Expand

              UnRegisterEvents(oDP)
            End If
          Next
        End If
      Next
      oTab.KillObject()
      oTab = Nothing
    Next
    mmapTabs.Clear()
    tabList.Controls.Clear()

    ' The record lock taken in UpdateUI is released last, after all panes have been unloaded.
    If moDataRecordLock IsNot Nothing Then
      moDataRecordLock.ReleaseAction()
    End If
  End Sub

  Private Sub DataPane_ShowForm(ByVal Sender As ucDataPane, ByVal frmNew As frmDataPaneForm)
    RaiseEvent ShowForm(Me, frmNew)
  End Sub

  Protected Overrides Sub ScaleControl(factor As SizeF, specified As BoundsSpecified)
    MyBase.ScaleControl(factor, specified)
  End Sub

  Public Property SplitterPos() As Integer
    Get
      Return PanelContainer.SplitterDistance
    End Get
    Set(ByVal Value As Integer)
      ' The value is clamped between the first panel's minimum and the width minus the second
      ' panel's minimum. With a minimum of 100, a width of 1000 and a second minimum of 200, 950
      ' becomes 800. Setting the value also enables SplitterChanged.
      PanelContainer.SplitterDistance = MinMax(Value, PanelContainer.Panel1MinSize, PanelContainer.Width - PanelContainer.Panel2MinSize)
      mbSplitterInit = True
    End Set
  End Property

  ''' <summary>
  ''' Rebuilds the control from arrTabs: Config is replaced with only the tabs the user may see,
  ''' plus all menus. The passed definitions are modified in place: they get Index, appended rights
  ''' filters and the explorer link. A second call with the same objects therefore appends the
  ''' rights filter again.
  ''' </summary>
  Public Sub InitTree(ByVal arrTabs As Configuration, Optional oProgress As clProgressCallback = Nothing, Optional ByVal bInitialFill As Boolean = True)
    Dim oTab As ucDataExplorerTab
    Dim oActiveTab As ucDataExplorerTab = Nothing
    Config = New Configuration
    tabList.Controls.Clear()
    Dim nIdx As Integer = 0
    ' Indexes follow configuration order and include tabs later rejected by the rights check.
    arrTabs.Tabs.ForEach(Sub(t) t.Index = IncAfter(nIdx))

    'ensure only authorized Tabs are populated

    For Each oTabDef As ucDataExplorer.TabDefinition In arrTabs.Tabs
      If oProgress IsNot Nothing Then
        ' Integer division spreads 15 progress steps over the tabs: 4 tabs give 3 each, 12 in
        ' total. More than 15 tabs give 0 per tab.
        oProgress.Increment(15 \ arrTabs.Tabs.Count)
      End If
      If mdGlobals.RightsManager.CheckRight(oTabDef) Then
        For Each aDefLevels As ucDataExplorer.TabLevel() In oTabDef.RealLevels
          For Each oDefLevel As ucDataExplorer.TabLevel In aDefLevels
            If oDefLevel IsNot Nothing Then
              Dim strStaticFilter As String = mdGlobals.RightsManager.GetFilterCondition(oDefLevel.Table)
              If strStaticFilter.IsNotEmpty Then
                ' A rights filter is combined with an existing static filter as
                ' "(existing)+rights": "X" and "Y" become "(X)+Y". Without an existing filter, the
                ' rights filter is used alone.
                oDefLevel.StaticFilter = IIf(oDefLevel.StaticFilter.IsNotEmpty, "(" & oDefLevel.StaticFilter & ")+", Nothing) & strStaticFilter
              End If
            End If
          Next
        Next
        'Now make sure config copy has DataExplorer
        oTabDef.SetDataExplorer(Me)

        oTab = New ucDataExplorerTab(oTabDef, DataBlock, PanelContainer.Panel2, Me, arrTabs, RowStyler, bInitialFill)
        Config.Tabs.Add(oTabDef)
        tabList.Controls.Add(oTab)

        'Falls normales Datenbanktab nicht leer, einfügen
        'bei leeren Tabelle wird die Datenbank nicht im Kontextmenu angezeigt
        If oTabDef.RealLevels(0)(0).GetTable IsNot Nothing Then
          ' Only tabs whose root table resolves are kept in mmapTabs. Such a tab still appears in
          ' the tab control, but GetTab, GetTabs and UnloadDataPanes do not see it.
          mmapTabs.Add(oTab)
        End If

        For Each aDPLevels As ucDataPane() In oTab.DataPaneLevels
          If aDPLevels IsNot Nothing Then
            For Each oDP As ucDataPane In aDPLevels
              If oDP IsNot Nothing Then
                AddHandler oDP.ShowForm, AddressOf DataPane_ShowForm
                AddHandler oDP.Expand, AddressOf DataPane_Expand
                RegisterEvents(oDP)
              End If
            Next
          End If
        Next

        ' Or evaluates both sides: the first authorized tab is the fallback, and any later tab
        ' marked IsDefault replaces it, so the last default wins.
        If oActiveTab Is Nothing Or oTabDef.IsDefault Then
          oActiveTab = oTab
        End If
      End If
    Next
    ' When the tab control already shows the chosen tab, setting SelectedTab raises no Selecting
    ' event. The handler is therefore called directly so the tab is still initialized.
    If tabList.TabCount > 0 AndAlso tabList.SelectedTab Is oActiveTab Then
      tabList_Selecting(tabList, New TabControlCancelEventArgs(oActiveTab, 0, False, TabControlAction.Selecting))
    Else
      tabList.SelectedTab = oActiveTab
    End If

    If tabList.SelectedTab Is Nothing Then
      mdTools.ShowError(_T("Achtung! Die aktuellen Berechtigungseinstellungen verhindern effektiv die Anzeige aller Karteireiter. Die Software wird voraussichtlich nicht sinnvoll benutzbar sein"))
    End If

    For Each item As ucDataExplorer.MenuDefinition In arrTabs.Menus
      Config.Menus.Add(item)
    Next

  End Sub

  ''' <summary>
  ''' Saves the active pane. Without a selected record, or when the main form reports missing
  ''' rights, it only informs the user. Saving stays True for the whole call and is reset on every
  ''' exit path, including a rethrown cancellation.
  ''' </summary>
  Public Sub Save(Optional ByVal bReselectAfterSave As Boolean = True, Optional oSaveSession As clDataBlock.clSaveSession = Nothing)
    If ActiveTab.SelectedItem Is Nothing Then
      ShowError(_T("Es ist kein Datensatz aktiv der gespeichert werden könnte"))
      Return
    ElseIf TypeOf ParentForm Is frmDataExplorerForm AndAlso
           CType(ParentForm, frmDataExplorerForm).CheckTagActionSave Then
      ShowInfo(_T("Der Datensatz konnte nicht gespeichert werden"),
               _T("Sie haben keine ausreichende Berechtigung für die Änderung des Datensatzes."))
      Return
    End If

    Saving = True

    Dim bShowProgressToken As Boolean = False
    Dim tokenProgress As frmIndeterminatedProgress.ProgressAutoHideToken = Nothing
    Dim tokenHourglass As mdHourglass.clHourGlassData = Nothing
    ' If the save has not finished by the time the debouncer runs this callback, input is disabled
    ' and a progress window and hourglass are shown. The flag records that they must be undone.
    Dim oDebouncer As clDebouncer =
      New clDebouncer(300, Sub()
                              If ParentForm Is Nothing Then Return
                              bShowProgressToken = True
                              If TypeOf ParentForm Is frmManagedForm Then CType(ParentForm, frmManagedForm).DisableInput()
                              tokenProgress = frmIndeterminatedProgress.ShowProgress(ParentForm)
                              tokenHourglass = mdHourglass.SetHourglass(ParentForm)
                            End Sub)
    Try
      Try
        Using mdTracer.TraceTimed("ucDataExplorer.Save")
          Using mdHourglass.SetHourglass(ParentForm)
            oDebouncer.Start()

            Using mdTracer.TraceTimed("ucDataExplorer.Save.Internal")
              ' With save rights the whole pane is saved. Without them, only the descendant
              ' controls that save related custom-form data are saved, each into the same save
              ' session.
              If mdGlobals.RightsManager.CheckRightSaveAllow(ActiveTab.SelectedItem.TableID) Then
                ActiveTab.ActiveDataPane.Save(False, oSaveSession)
              Else
                For Each oSaveContainer As ICustomFormRelatedSavable In ActiveTab.ActiveDataPane.Controls.Descendants(Of ICustomFormRelatedSavable)()
                  oSaveContainer.Save(oSaveSession)
                Next
              End If
            End Using

            oDebouncer.Stop()

            If bShowProgressToken Then
              tokenProgress.Dispose()
              If ParentForm IsNot Nothing AndAlso TypeOf ParentForm Is frmManagedForm Then
                CType(ParentForm, frmManagedForm).EnableInput()
              End If
              ' Clearing the flag after the normal cleanup keeps the Finally block from disposing
              ' the progress token a second time.
              bShowProgressToken = False
            End If

          End Using
        End Using
      Catch ex As OperationCanceledException
        ' Cancellation goes to the caller with Dirty unchanged. The two handlers below report the
        ' error and leave Dirty set, so unsaved changes stay flagged.
        Throw
      Catch ex As NoCaseSelectedException
        ShowInfo(ParentForm, _T("Speichern nicht möglich"), ex.Message, _T("Achtung: Änderungen wurden nicht gespeichert." & vbCrLf & "Es wurde kein Vorgang ausgewählt/erstellt."), Nothing, Nothing, CType(65535, garveLin.Net.Tools.TaskDialog.TaskDialogIcon))
        Saving = False
        Exit Sub
      Catch ex As Exception
        ShowError(ex, _T("Beim Speichern der Daten ist ein Fehler aufgetreten"))
        Saving = False
        Exit Sub
      Finally
        If bShowProgressToken Then
          tokenProgress.Dispose()
          If ParentForm IsNot Nothing AndAlso TypeOf ParentForm Is frmManagedForm Then
            CType(ParentForm, frmManagedForm).EnableInput()
          End If
        End If
        If tokenHourglass IsNot Nothing Then
          tokenHourglass.Dispose()
        End If
      End Try

      ' Reached only after a successful save: Dirty is cleared, which also empties Changes, and
      ' Clean fires.
      Dirty = False
      RaiseEvent Clean()

      If ActiveTab IsNot Nothing Then
        If bReselectAfterSave Then
          Try
            ActiveTab.FilterTree.SelectItem(ActiveTab.SelectedItem, True, True, True)
            'wir suchen den Datensatz normalerweise im aktuellen Teilbaum
            'der unter dem selektierten Objekt liegt. Ausnahmslos. 
            'Ein ObjectNotFoundException kann daher nur bedeuten, dass
            'der Datensatz nicht mehr in den ListFelder nach Filter angezeigt wird.
            'In diesem Fall führen wir den select, der im Grunde ein "Reload" darstellt, erneut aus
            'aber ohne die nachfolgenden Solls einzulesen, um zu sehen ob der Datensatz
            'allenfalls mit anderer Tabelle mit dem Key verlinkt ist.
          Catch ex As Exception
            Try
              ' The fallback reselect runs with bNew False and throws if the record is found in no
              ' tab; the nested Catch then shows just this record in the tree.
              SelectItem(ActiveTab.SelectedItem, False)
            Catch exIgnore As Exception
              ActiveTab.FilterTree.ForceShowSingleItem(ActiveTab.SelectedItem)
            End Try
            ' Wenn ein Reselect nicht möglich ist, wird der einzelne Datensatz angezeigt
          End Try
        End If
      End If

      Saving = False

      RaiseEvent Saved(Me, ActiveTab.SelectedItem)
    Finally
      Saving = False
    End Try
  End Sub

  ''' <summary>
  ''' Refreshes the panes for a newly selected record with layout and redraw suspended. The previous
  ''' record lock is released, the matching pane is shown, and rows of deeper levels are cleared
  ''' from the data block. The tab is then filled, a new lock is taken if the level asks for one,
  ''' and selection events are raised.
  ''' </summary>
  Private Sub UpdateUI(ByVal oIdentifier As clRowIdentifier, Optional ByVal bNew As Boolean = False)
    'Prepare UI Changes
    OnPreUpdateUI(oIdentifier, bNew)

    Try
      SuspendLayout()

      SetRedrawEnabled(Me, False)
      'Release an existing Lock
      If moDataRecordLock IsNot Nothing Then
        moDataRecordLock.ReleaseAction()
        moDataRecordLock = Nothing
      End If


      'Fill Datapanes
      ShowDataPaneInActiveTab(oIdentifier)

      'Alle DataPanes bis runter zur Tabelle leeren
      Dim bLockDataRecordFirstFound As Boolean = False
      ' Once the level of the selected table is found, every later slot in that layer and in all
      ' deeper layers has its table's rows removed, so deeper panes do not show rows of a previous
      ' parent. With [[A],[B,C]], selecting A clears B and C, and selecting B clears only C.
      Dim bLockDataRecord As Boolean = False
      For nLevels As Integer = 0 To ActiveTab.TabDef.RealLevels.Length - 1
        ' For the three listed table IDs, and only for an existing record, the value of that
        ' table's 6B0 field is registered through SetUniqueID as an AD identifier. The check sits
        ' inside the level loop, so it repeats once per layer.
        If oIdentifier.TableID.IsAnyOf("10", "50", "13") AndAlso bNew = False Then
          Dim oOwner As clRowData.clFieldData = DataBlock(oIdentifier.TableID & "6B0")
          Dim strNewID As String = oOwner.ValueStringNullable
          DataBlock.SetUniqueID(New clRowIdentifier(strNewID, oIdentifier.Owner, AD.Table))
        End If

        For Each oTabDefLevel As ucDataExplorer.TabLevel In ActiveTab.TabDef.RealLevels(nLevels)
          If oTabDefLevel Is Nothing Then Continue For

          If oIdentifier.TableID = oTabDefLevel.Table Then
            bLockDataRecordFirstFound = True
            bLockDataRecord = oTabDefLevel.LockDataRecord
          ElseIf bLockDataRecordFirstFound Then
            DataBlock.Rows.Remove(mdGlobals.TableMap.Item(oTabDefLevel.Table))
          End If
        Next
      Next

      ActiveTab.Fill(oIdentifier, bNew)

      ' Locking applies only to existing records whose level sets LockDataRecord. If the lock
      ' cannot be obtained, the pane is switched to read-only and a warning is shown, and the lock
      ' object is kept so the next UpdateUI or UnloadDataPanes releases it.
      If bLockDataRecord AndAlso Not bNew Then
        moDataRecordLock = SessionInfo.CreateLockAction(DataBlock.GetDataEngine, clSessionInfo.enLockAction.enDataRecord, Settings.UID, oIdentifier.FullID)
        If Not moDataRecordLock.LockAction(8) Then
          If Not ActiveTab.ActiveDataPane.ReadOnly Then ActiveTab.ActiveDataPane.ReadOnly = True
          moDataRecordLock.ShowWarnMessage()
        End If
      End If

      'Informiere Readaccess über Selektion
      DataChangeEventMgr.eAgenturEvent(DataBlock,
                                       clDataChangeEventMgr.enAction.enRecordSelected,
                                       New Object() {oIdentifier})

      If mdTools.IsDebugFlagTrue("ENABLE_TRANSLATE_CUSTOMFORMS") AndAlso
         ActiveTab.ActiveDataPane IsNot Nothing AndAlso
         TypeOf ActiveTab.ActiveDataPane.ActiveTab.ChildForm Is frmCustomFormBasicEditor AndAlso
         Not CType(ActiveTab.ActiveDataPane.ActiveTab.ChildForm, frmCustomFormBasicEditor).getTranslatedOnCodeLoad() Then
        RaiseEvent Clean() 'cleans all captions from another customForm
      End If
      ' Clean also clears Dirty through ucDataExplorer_Clean, so a fresh selection starts with an
      ' empty change list.
      RaiseEvent Clean() 'Force refresh for Arrow-Focus
      RaiseEvent ItemSelected(Me, oIdentifier)

    Finally
      ResumeLayout()
      SetRedrawEnabled(Me, True)
      Invalidate(True)
    End Try
  End Sub

  Public Sub ShowDataPaneInActiveTab(ri As clRowIdentifier)
    Dim oNewDataPane As ucDataPane = ActiveTab.ShowDataPane(ri)
    ' The pane shown last is remembered so DataPane_Expand can reach its expand button when no
    ' explorer is given.
    If oNewDataPane IsNot Nothing Then moLastActiveDataPane = oNewDataPane
  End Sub


  Private Sub OnPreUpdateUI(ByVal ridIdentifier As clRowIdentifier, ByVal bNew As Boolean)
    RaiseEvent PreUpdateUI(Me, ridIdentifier, bNew)
  End Sub

  Public Sub RemoveItem(ByVal oIdentifier As clRowIdentifier)
    ActiveTab.FilterTree.RemoveItem(oIdentifier)
  End Sub

  ''' <summary>
  ''' Returns True without any refresh when the record is already the active tab's selection.
  ''' Otherwise it selects the record like SelectItem but returns False instead of throwing when it
  ''' is not found.
  ''' </summary>
  Public Function SelectItemNoThrow(ByVal oIdentifier As clRowIdentifier, Optional ByVal bNew As Boolean = False) As Boolean
    If ActiveTab IsNot Nothing Then
      If ActiveTab.SelectedItem IsNot Nothing Then
        If oIdentifier IsNot Nothing Then
          If ActiveTab.SelectedItem = oIdentifier Then
            Return True
          End If
        End If
      End If
    End If

    Return InternalSelectItem(oIdentifier, bNew, False)
  End Function

  Public Sub SelectItem(ByVal oIdentifier As clRowIdentifier, Optional ByVal bNew As Boolean = False)
    InternalSelectItem(oIdentifier, bNew, True)
  End Sub

  Public Sub ClearTree(Optional ByVal bWithFinalUpdate As Boolean = True)
    ActiveTab.FilterTree.ClearTree(bWithFinalUpdate)
  End Sub

  Public Function SelectedItem() As clRowIdentifier
    Return Me.ActiveTab?.SelectedItem
  End Function

  ''' <summary>
  ''' Candidate tabs are the active tab first, if it holds the table, then every tab holding it, so
  ''' the active tab may be tried twice. The first tab that succeeds is selected and ItemSelected
  ''' fires. A new record skips the tree search and goes straight to UpdateUI. With the flag set, a
  ''' miss raises a localized exception.
  ''' </summary>
  Protected Function InternalSelectItem(ByVal oIdentifier As clRowIdentifier, Optional ByVal bNew As Boolean = False, Optional ByVal bThrowErrorIfKeyNotFound As Boolean = True) As Boolean
    Dim lst As New List(Of ucDataExplorerTab)
    If ActiveTab IsNot Nothing AndAlso IsOneOf(oIdentifier.TableID, ActiveTab.TabDef.Tables) Then
      lst.Add(ActiveTab)
    End If
    lst.AddRange(GetTabs(oIdentifier.TableID))
    Dim bOk As Boolean = False
    If lst.Count > 0 Then
      For Each ctrl As ucDataExplorerTab In lst
        If ctrl IsNot Nothing Then
          If bNew Then
            ctrl.FilterTree.ClearSelection()
            UpdateUI(oIdentifier, bNew)
            bOk = True
          Else
            bOk = ctrl.FilterTree.SelectItem(oIdentifier, True, False, False)
          End If
          If bOk Then
            tabList.SelectedTab = ctrl

            RaiseEvent ItemSelected(Me, oIdentifier)
            Return bOk
          End If
        End If
      Next
    Else
      mdTracer.Trace("SelectItem", "Error:", "No tab available for table '" & oIdentifier.Table.TableID & "'")
    End If

    If bThrowErrorIfKeyNotFound AndAlso Not bOk Then
      Throw New clLocalizedException("Datensatz nicht gefunden. Sie besitzen evtl. nicht die notwendigen Berechtigungen.")
    Else
      Return bOk
    End If
  End Function

  ''' <summary>
  ''' With an index, the active tab wins when its Index matches, whatever the name; otherwise both
  ''' index and, if given, name must match. Without an index, the active tab is preferred when it
  ''' holds the table and matches the name; otherwise the first matching tab in mmapTabs is
  ''' returned.
  ''' </summary>
  Public Function GetTab(ByVal strTableID As String, Optional ByVal nIndex As Integer = -1, Optional strTabName As String = Nothing) As ucDataExplorerTab
    If nIndex >= 0 Then
      If ActiveTab.TabDef.Index = nIndex Then
        Return ActiveTab
      Else
        Return mmapTabs.Find(Function(t) t.TabDef.Index = nIndex AndAlso
                                          (IsEmpty(strTabName) OrElse t.TabDef.Name = strTabName))
      End If
    Else
      If ActiveTab Is Nothing Then Return Nothing

      If IsOneOf(strTableID, ActiveTab.TabDef.Tables) Then
        If IsEmpty(strTabName) OrElse ActiveTab.TabDef.Name = strTabName Then
          Return ActiveTab
        End If
      End If
      Return mmapTabs.Find(Function(t) IsOneOf(strTableID, t.TabDef.Tables) AndAlso
                                       (IsEmpty(strTabName) OrElse t.TabDef.Name = strTabName))
    End If
  End Function

  Public Function GetTabs(ByVal strTableID As String) As List(Of ucDataExplorerTab)
    Return mmapTabs.FindAll(Function(t) IsOneOf(strTableID, t.TabDef.Tables))
  End Function

  ''' <summary>
  ''' Does nothing when the active tab already shows the table. Otherwise it reselects the record
  ''' the target tab last had, or just shows that tab when it has none.
  ''' </summary>
  Public Sub SwitchTab(ByVal strTableID As String)
    If Not IsOneOf(strTableID, ActiveTab.TabDef.Tables) Then
      Dim tab As ucDataExplorerTab = GetTab(strTableID)
      If tab IsNot Nothing AndAlso tab.SelectedItem IsNot Nothing AndAlso Not tab.SelectedItem.IsEmpty Then
        SelectItem(tab.SelectedItem)
      Else
        ShowTab(strTableID)
      End If
    End If
  End Sub

  Public Sub ShowTab(ByVal strTableID As String, Optional ByVal nIndex As Integer = -1, Optional strTabName As String = Nothing)
    ' When no tab matches both index and name, the lookup is retried by index alone. The handler
    ' is then called directly so the tab is refreshed even if it was already selected and no
    ' Selecting event fired.
    tabList.SelectedTab = If(GetTab(strTableID, nIndex, strTabName), GetTab(strTableID, nIndex)) 'falls kein Tab mit TabName gefunden, trotzdem mit Index suchen
    tabList_Selecting(Me, New TabControlCancelEventArgs(tabList.SelectedTab, tabList.SelectedIndex, False, TabControlAction.Selecting))
  End Sub

  Public Sub ReselectItem(Optional ByVal bThrowErrorOnNotFound As Boolean = True)
    If ActiveTab IsNot Nothing Then
      Try
        If ActiveTab.SelectedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(ActiveTab.SelectedItem.Key) Then
          ' Only a remembered record with a non-empty key is reselected.
          ActiveTab.FilterTree.SelectItem(ActiveTab.SelectedItem, True, bThrowErrorOnNotFound)
        End If
      Catch ex As Exception
        '19.04.2006 Fehler sichtbar anzeigen
        'die Exception wird für mich nicht sichtbar in einer Alert Box aufgerufen, 
        'wenn die nächste Selektion ausgeführt wird. Die Function geht davon aus, 
        'dass die Exception abgearbeitet ist, bevor die nächste Selektion ausgeführt wird.
        ShowError(ex)
      End Try
    End If
  End Sub

  Public Sub Requery()
    ActiveTab.FilterTree.Requery()
    ActiveTab.FilterTree.SelectItem(Nothing)
  End Sub

  ''' <summary>
  ''' Runs before any selection or tab change. Dirty data is saved or discarded, unless the setting
  ''' to discard without asking is on, in which case nothing is done here. Users without save rights
  ''' on the current table are not asked and their changes are discarded.
  ''' </summary>
  Public Sub NotifyBeforeSelChange()
    If Dirty AndAlso
       Not Settings.DBProps.DiscardWithoutQuestion.Value Then

      Dim strChangeInfo As String = ""
      ' The list of changed fields, taken from Changes, is appended to the question only when that
      ' setting is on.
      If Settings.DBProps.ListChangesInSaveDialog.Value Then
        strChangeInfo = ChangedDataInformation(DataBlock, Changes)
      End If

      If ActiveTab.SelectedItem IsNot Nothing AndAlso
         mdGlobals.RightsManager.CheckRightSaveAllow(ActiveTab.SelectedItem.TableID) Then
        ' A dialog result of 1000 saves without reselecting. Any other result clears Dirty, which
        ' also empties Changes.
        If ShowInfo(Me,
                    _T("Ungespeicherte Änderungen"),
                    _T("Die Daten sind nicht gespeichert, soll jetzt gespeichert werden?") & strChangeInfo,
                    vbNullString, vbNullString,
                    New String() {_T("Ja"), _T("Nein")}, CType(65533, garveLin.Net.Tools.TaskDialog.TaskDialogIcon)) = 1000 Then
          Save(False)
        Else 'user does not want to save
          Dirty = False
        End If
      Else
        Dirty = False
      End If
    End If
  End Sub

  Private Sub tabList_Selecting(ByVal sender As Object, ByVal e As TabControlCancelEventArgs) Handles tabList.Selecting
    'Warn if Changes exist
    If ActiveTab IsNot Nothing AndAlso ActiveTab.FilterTree IsNot Nothing Then
      ActiveTab.FilterTree.BeforeLeave()
    End If
    ' CurrentTabInitialized is False while the switch runs and becomes True only when the handler
    ' reaches its end; early returns leave it False.
    CurrentTabInitialized = False
    'Get new ActiveTab
    Dim oNewActiveTab As ucDataExplorerTab = CType(e.TabPage, ucDataExplorerTab)
    If oNewActiveTab Is Nothing Then Return
    If mbShutingDown = True Then Return
    ' A requery is needed when switching from another tab to one whose filter tree holds no rows.
    Dim bReqiredRequery As Boolean = False
    If oNewActiveTab IsNot ActiveTab OrElse ActiveTab Is Nothing Then
      'NotifyBeforeSelChange
      NotifyBeforeSelChange()

      'Change ActiveTab
      If oNewActiveTab.FilterTree Is Nothing Then
        ' A tab without a filter tree collapses the tree side, so its panes fill the whole width.
        DataPane_Expand(True, Me)
      Else
        oNewActiveTab.FilterTree.LoadAsSubControl(SplitContainerDockingForm.Panel1, True)
      End If
      If ActiveTab IsNot Nothing Then
        If oNewActiveTab.FilterTree.RowCount = 0 Then
          bReqiredRequery = True
        End If
      End If
      ActiveTab = oNewActiveTab

      If IsNotEmpty(ActiveTab.TabDef.SearchIcon) Then
        ' A tab's own SearchIcon takes precedence; otherwise the icon of SearchTable's table is
        ' used. With neither set, the search button keeps its previous image and text.
        ActiveTab.FilterTree.btnSearch.Image = IconStore.GetImage(ActiveTab.TabDef.SearchIcon, 32, clIconStore.enIconState.Search)
        ActiveTab.FilterTree.btnSearch.Text = _T("Erweiterte Suche")
      ElseIf IsNotEmpty(ActiveTab.TabDef.SearchTable) Then
        ActiveTab.FilterTree.btnSearch.Image = IconStore.GetImage(mdGlobals.TableMap(ActiveTab.TabDef.SearchTable).Icon, 32, clIconStore.enIconState.Search)
        ActiveTab.FilterTree.btnSearch.Text = _T("Erweiterte Suche")
      End If
    End If
    ' A tab with a tree but no remembered selection requeries if needed and selects nothing. A
    ' remembered record is shown again.
    If oNewActiveTab.FilterTree IsNot Nothing AndAlso oNewActiveTab.SelectedItem Is Nothing Then
      If bReqiredRequery Then
        oNewActiveTab.FilterTree.Requery()
      End If
      oNewActiveTab.FilterTree.SelectItem(Nothing)
    ElseIf oNewActiveTab.SelectedItem IsNot Nothing Then
      'only changed the Tab -> fill current datapane for item selected in current item selected
      UpdateUI(oNewActiveTab.SelectedItem)
    ElseIf Not String.IsNullOrEmpty(oNewActiveTab.TabDef.RealLevels(0)(0).Table) AndAlso
      oNewActiveTab.TabDef.RealLevels(0)(0).Table <> "0Z" Then
      ' With no selection and a root table other than "0Z", the panes are filled with a keyless
      ' identifier of the root table, which ucDataExplorerTab.Fill shows disabled.
      UpdateUI(New clRowIdentifier(Nothing, "", DataBlock.TableMap(oNewActiveTab.TabDef.RealLevels(0)(0).Table)))
    End If
    If ActiveTab.FilterTree IsNot Nothing Then ActiveTab.FilterTree.OnActivateDataExplorerTab()
    CurrentTabInitialized = True
  End Sub

  ''' <summary>
  ''' Chain for pending edits: the filter tree raises deselecting, the tab forwards it, and this
  ''' asks about unsaved changes before the tree moves on.
  ''' </summary>
  Private Sub ActiveTab_ItemDeSelecting(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier) Handles ActiveTab.ItemDeSelecting
    NotifyBeforeSelChange()
  End Sub

  ''' <summary>
  ''' Reached only for final selections, since the tab forwards ItemSelected only when bFinalUpdate
  ''' is set.
  ''' </summary>
  Private Sub ActiveTab_ItemSelected(ByVal Sender As ucFilterTree, ByVal e As clRowIdentifier) Handles ActiveTab.ItemSelected
    UpdateUI(e)
  End Sub

  Private moLastActiveDataPane As ucDataPane

  ''' <summary>
  ''' bExpand True collapses the tree panel so the panes take the full width. The expand button of
  ''' the active pane, or else of the pane shown last, is made visible so the user can restore the
  ''' tree from inside the pane.
  ''' </summary>
  Public Sub DataPane_Expand(ByVal bExpand As Boolean, ByVal oDataExplorer As ucDataExplorer)
    Dim oActiveDataPane As ucDataPane = Nothing
    If oDataExplorer IsNot Nothing Then
      oActiveDataPane = oDataExplorer.ActiveTab.ActiveDataPane
    End If

    If oActiveDataPane IsNot Nothing Then
      'Management der Visible Property des toggle Buttons, so dass ein Button anklickbar ist, der sich in einem
      'versteckten datapane Element befindet
      oActiveDataPane.btnExpand.Visible = True
      moLastActiveDataPane = oActiveDataPane
    ElseIf moLastActiveDataPane IsNot Nothing Then
      moLastActiveDataPane.btnExpand.Visible = True
    End If
    PanelContainer.Panel1Collapsed = bExpand
  End Sub

  ''' <summary>
  ''' Every raise of Clean ends here, so each Clean also empties Changes.
  ''' </summary>
  Private Sub ucDataExplorer_Clean() Handles Me.Clean
    Dirty = False
  End Sub

  Public Changes As New List(Of clRowData.clFieldData)

  ''' <summary>
  ''' Records changed fields only for tables the user may save, so fields without rights never make
  ''' the explorer dirty. A field already listed is removed and re-added, leaving one entry per
  ''' FieldID at the end of the list: changing X, Y, then X again gives Y, X.
  ''' </summary>
  Private Sub ucDataExplorer_EA_Changed(ByVal Sender As Object, ByVal e As clRowData.clFieldData) Handles MyBase.EA_Changed
    If e.Field IsNot Nothing Then
      If mdGlobals.RightsManager.CheckRightSaveAllow(e.Field.Table.TableID) Then
        Dim nChangeID As Integer = Changes.FindIndex(Function(item) item.FieldID = e.FieldID)
        If nChangeID > -1 Then
          Changes.RemoveAt(nChangeID)
        End If
        Changes.Add(e)
        Dirty = True
      End If
    End If
  End Sub

  Public Delegate Sub SavedEventHandler(ByVal Sender As ucDataExplorer, ByVal oItem As clRowIdentifier)
  Public Event Saved As SavedEventHandler

  Public Delegate Sub CleanEventHandler()
  Public Event Clean As CleanEventHandler

  Public Event SplitterChanged(ByVal Sender As ucDataExplorer)

  Private Sub PanelContainer_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles PanelContainer.SplitterMoved
    ' Reported only after SplitterPos has been set once and while the tree panel is visible, so
    ' layout moves made before that are not passed on.
    If mbSplitterInit AndAlso Not PanelContainer.Panel1Collapsed Then
      RaiseEvent SplitterChanged(Me)
    End If
  End Sub

  ''' <summary>
  ''' Collapses the docking panel, clears it, and disposes the control set by ShowDockingForm, so
  ''' the same control cannot be docked again.
  ''' </summary>
  Public Sub HideDockingForm()
    SplitContainerDockingForm.Panel2Collapsed = True
    SplitContainerDockingForm.Panel2.Controls.Clear()
    DockingControl.Dispose()
    DockingControl = Nothing
  End Sub

#Region "Datalocking Handling"
  ''' <summary>
  ''' Lock on the currently shown record, held from UpdateUI until the next UpdateUI or
  ''' UnloadDataPanes releases it.
  ''' </summary>
  Private moDataRecordLock As clSessionInfo.clLockAction = Nothing
#End Region

  ''' <summary>
  ''' True while Save runs; every exit path of Save sets it back to False.
  ''' </summary>
  Public Property Saving() As Boolean = False
End Class
