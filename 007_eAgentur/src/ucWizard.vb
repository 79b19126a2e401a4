' Hosts a wizard built from a stored custom form. The data block constructor fetches that form's
' XML and reads the title, header form, table, image and two optional flags from its root. It then
' resolves the table's row identifier and deserializes the pane list through the nested
' WizardConfiguration. WizardConfiguration uses a cached XmlSerializer whose UnknownAttribute
' handler splices in other stored forms named by Include or Import attributes, after optionally
' rewriting $placeholders. PaneDefinition describes one wizard step. GetXML writes a declaration
' naming Windows-1252, which matches the byte encoding Deserialize hands to the serializer.
Option Explicit On

Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Windows.Forms
Imports System.Text
Imports System.ComponentModel
Imports eAgentur.xtbl.CF
Imports eAgentur.xtbl.UI
Imports eAgentur.xtbl.WF
Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Reflection

Public Class ucWizard
    Inherits ucManagedControl

#Region " Member Variables "
    ' ------------------------------------ Settings -----------------------------------------------
    Private mstrMainCustomFormName As String
    Private mstrTitle As String
    Private mstrHeaderForm As String
    Private mstrTableID As String
    Private mstrWizardImage As String

    ''' <summary>
    ''' Both flags default to True and keep that value when the form XML has no matching element.
    ''' </summary>
    Private mbSaveImmediate As Boolean = True
    Private mbShowSaveIcon As Boolean = True

    Private mPath As Integer = 0

    ''' <summary>
    ''' Filled from the Panes of the deserialized WizardConfiguration. It stays Nothing after the
    ''' default constructor, or when Deserialize fails before reaching that step.
    ''' </summary>
    Private mmapPanes As List(Of PaneDefinition)

    Private moWizardRowIdentifier As clRowIdentifier

    Private oDE As ucDataExplorer

    Public Config As WizardConfiguration
#End Region

#Region " Properties "
    ReadOnly Property MainCustomFormName() As String
        Get
            Return mstrMainCustomFormName
        End Get
    End Property
    ReadOnly Property HeaderForm() As String
        Get
            Return mstrHeaderForm
        End Get
    End Property
    ReadOnly Property Title() As String
        Get
            Return mstrTitle
        End Get
    End Property
    ReadOnly Property TableID() As String
        Get
            Return mstrTableID
        End Get
    End Property
    ReadOnly Property WizardImage() As String
        Get
            Return mstrWizardImage
        End Get
    End Property
    ReadOnly Property SaveImmediate() As Boolean
        Get
            Return mbSaveImmediate
        End Get
    End Property
    ReadOnly Property ShowSaveIcon() As Boolean
        Get
            Return mbShowSaveIcon
        End Get
    End Property
    ''' <summary>
    ''' The only settable setting; it is backed by mPath, which starts at 0.
    ''' </summary>
    Property FlowPath() As Integer
        Get
            Return mPath
        End Get
        Set(ByVal value As Integer)
            mPath = value
        End Set
    End Property
    ReadOnly Property Panes() As List(Of PaneDefinition)
        Get
            Return mmapPanes
        End Get
    End Property
    ReadOnly Property WizardRowIdentifier() As clRowIdentifier
        Get
            Return moWizardRowIdentifier
        End Get
    End Property
    ReadOnly Property DataExplorer() As ucDataExplorer
        Get
            Return oDE
        End Get
    End Property

#End Region

#Region " Events "
    Public Event ItemSelected(Sender As ucDataExplorer, e As clRowIdentifier)
    Public Event Saved(ByVal Sender As ucDataExplorer, ByVal oItem As clRowIdentifier)
    Public Event Clean()
    Public Event SplitterChanged(ByVal Sender As ucDataExplorer)
    Public Event DirtyChanged(Sender As ucDataExplorer)
#End Region

#Region " Default Constructor "
    ''' <summary>
    ''' Leaves the data explorer, settings, row identifier and panes unset; only the data block
    ''' constructor fills them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Constructor with data block "

    ''' <summary> parameterised constructor </summary>
    Public Sub New(oDataBlock As clDataBlock, strMainCustomFormName As String)
        MyBase.New(oDataBlock)

        ' The data explorer is created before Deserialize runs, so it exists even when reading the
        ' form fails.
        oDE = New ucDataExplorer(oDataBlock, Nothing)

        mstrMainCustomFormName = strMainCustomFormName

        ' Must run after mstrMainCustomFormName is assigned, because Deserialize looks the form up
        ' by that name.
        Me.Deserialize(oDataBlock)

    End Sub
#End Region

#Region " Deserialize "
    Private Sub Deserialize(oDataBlock as clDataBlock)
        Try
            Dim strXML As String = mdCustomForm.GetCustomForm(oDataBlock, mstrMainCustomFormName).XML
            ' The same XML text is parsed twice: here as an XElement for the flat settings, and
            ' again by the XmlSerializer for the panes.
            Dim oRoot As XElement = XElement.Parse(strXML)

            ' HeaderForm, Title, TableID and Image are required: a missing element makes .Value
            ' throw and the Catch reports it. Every setting after the failing line keeps its
            ' default; for example, without Title the table, image, row identifier and panes all
            ' stay Nothing.
            mstrHeaderForm = oRoot.Element("HeaderForm").Value
            mstrTitle = oRoot.Element("Title").Value
            mstrTableID = oRoot.Element("TableID").Value
            mstrWizardImage = oRoot.Element("Image").Value
            ' For the optional flags, only an element that is present overrides the True default,
            ' after its text passes through mdTypes.MakeBool.
            If oRoot.Element("SaveImmediate") IsNot Nothing Then
                mbSaveImmediate = mdTypes.MakeBool(oRoot.Element("SaveImmediate").Value)
            End If
            If oRoot.Element("ShowSaveIcon") IsNot Nothing Then
                mbShowSaveIcon = mdTypes.MakeBool(oRoot.Element("ShowSaveIcon").Value)
            End If

            ' Any exception from the row lookup ends in the Catch below, so the panes are then
            ' left unset.
            moWizardRowIdentifier = GetRowIDByTableID(oDataBlock, mstrTableID)

            ' Deserializing can re-enter Serializer_UnknownAttribute for each Include or Import
            ' attribute in the pane XML.
            mmapPanes = WizardConfiguration.Deserialize(strXML).Panes

        Catch ex As Exception
            ShowError(ex, _TF("Fehler beim lesen der eingebundenen Oberfläche {0}", mstrMainCustomFormName), True)
        End Try
    End Sub
#End Region

#Region " GetRowIDByTableID "
    Private Function GetRowIDByTableID(oDataBlock As clDataBlock, oTableID As String) As clRowIdentifier
        GetRowIDByTableID = oDataBlock.GetRow(oTableID, False).Identifier

    End Function
#End Region

#Region " Cross-library Classes "

    ''' <summary>
    ''' The ProgId gives the class a fixed COM identifier; the instance just carries the form it was
    ''' built with.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("ShowFormEventArgs_NET.ShowFormEventArgs")>
    Public NotInheritable Class ShowFormEventArgs
        Inherits EventArgs

        Public frm As Form

        Public Sub New(frm As Form)
            Me.frm = frm
        End Sub
    End Class

#End Region

#Region " Nested Classes "

    Public Class WizardConfiguration

#Region " Additional Dependent Types "
        ''' <summary>
        ''' Extra types handed to every full serializer, so polymorphic members such as page
        ''' descriptors and filter items inside pane definitions can be read and written.
        ''' </summary>
        Private Shared oAdditionalXmlSerializationTypes() As Type = {GetType(PaneDefinition), GetType(mdFieldmap.JoinMapEntry), GetType(ucDataExplorer.clPageList), GetType(ucDataExplorer.clPageList.clPageDescriptorCustomForm), GetType(ucDataExplorer.clPageList.clPageDescriptorCustomFormSet), GetType(ucDataExplorer.clPageList.clPageDescriptorMasterDetail), GetType(ucDataExplorer.clPageList.clPageDescriptorRandomForm), GetType(ucDataExplorer.clPageList.clPageDescriptorStack), GetType(ucDataExplorer.clPageList.clPageDescriptorWebForm), GetType(clMultiRowControlFilterItemCheckBox), GetType(clMultiRowControlFilterItemComboBox), GetType(clMultiRowControlFilterItemDateNavigator)}
#End Region

#Region " Members "
        Private _Panes As List(Of PaneDefinition)
        Private _Config As XElement
#End Region

#Region " Constructor "
        Public Sub New()
            _Panes = New List(Of PaneDefinition)
        End Sub
#End Region


#Region " Serializer "
        Private Shared Function GetSerializerFull() As XmlSerializer
            Return GetSerializerFull(GetType(WizardConfiguration))
        End Function

        ''' <summary>
        ''' Takes the root type as a parameter so the Include handler can build a serializer for
        ''' whatever object carried the attribute, such as a PaneDefinition. The lambda attaches the
        ''' UnknownAttribute handler to the serializer returned from the cache.
        ''' </summary>
        Public Shared Function GetSerializerFull(mainType As Type) As XmlSerializer


            Return mdGlobals.GetCachedXmlSerializer(mainType,
                                                    oAdditionalXmlSerializationTypes,
                                                    Sub(oSerializer As XmlSerializer)
                                                        AddHandler oSerializer.UnknownAttribute, AddressOf WizardConfiguration.Serializer_UnknownAttribute
                                                    End Sub)

        End Function

        Private Shared Function GetSerializerPanes() As XmlSerializer
            ' This serializer is rooted at a bare pane list and uses a narrower type list than the
            ' full serializer: it has no web form page descriptor and no filter item types.
            Dim additionalTypesPanes() = {GetType(PaneDefinition), GetType(mdFieldmap.JoinMapEntry), GetType(ucDataExplorer.clPageList), GetType(ucDataExplorer.clPageList.clPageDescriptorCustomForm), GetType(ucDataExplorer.clPageList.clPageDescriptorCustomFormSet), GetType(ucDataExplorer.clPageList.clPageDescriptorMasterDetail), GetType(ucDataExplorer.clPageList.clPageDescriptorRandomForm), GetType(ucDataExplorer.clPageList.clPageDescriptorStack)}

            Return mdGlobals.GetCachedXmlSerializer(GetType(List(Of PaneDefinition)),
                                                    additionalTypesPanes,
                                                    Sub(oSerializer As XmlSerializer)
                                                        AddHandler oSerializer.UnknownAttribute, AddressOf WizardConfiguration.Serializer_UnknownAttribute
                                                    End Sub)

        End Function

        Public Shared Sub Serializer_UnknownAttribute(sender As Object, e As XmlAttributeEventArgs)
            If e.Attr.Name = "Include" OrElse e.Attr.Name = "Import" Then
                Dim oHeaderFormName As String = ""

                ' Mapping String-Ersetzungen (da in jedem Falle 2er-schritte gemacht werden 
                ' geht hier Search - Replace - Search - Replace ...
                Dim arrMappings() As String = {}

                ' An Import with a space after position 0 splits into a form name (text before the
                ' first space) and a flat mapping list (the rest, split on comma and equals with
                ' single-quote quoting). Any other value, including one that starts with a space,
                ' is taken whole as the form name.
                If e.Attr.Name = "Import" AndAlso e.Attr.Value.IndexOf(" "c) > 0 Then
                    Dim strAttrValue As String = e.Attr.Value
                    oHeaderFormName = strAttrValue.Substring(0, strAttrValue.IndexOf(" "c))

                    arrMappings = SplitWithDelimAndQuote(strAttrValue.Substring(strAttrValue.IndexOf(" "c) + 1), ",=", "'")
                Else
                    oHeaderFormName = e.Attr.Value
                End If

                Dim strNewHeaderXML As String = Nothing
                Try
                    ' The lease is released by Using even when the lookup throws. The CF table row
                    ' for the form name is fetched with the default owner before its custom form
                    ' XML is read.
                    Using oDataBlockLease = clDataBlockPool.Acquire("ucWizard.Serializer_UnknownAttribute")
                        Dim oDataBlock = oDataBlockLease.DataBlock

                        oDataBlock.GetRow(New clRowIdentifier(oHeaderFormName, xtbl.CF.Table.DefaultOwner, xtbl.CF.Table), False)
                        strNewHeaderXML = mdCustomForm.GetCustomForm(oDataBlock, oHeaderFormName).XML
                    End Using
                    ' Mappings anwenden
                    If e.Attr.Name = "Import" AndAlso arrMappings IsNot Nothing Then
                        ' Entries are read as search/replace pairs, so an odd count makes the last
                        ' read run past the end and lands in the Catch. For example, the pair
                        ' "Name:" and "Abc" turns each "$Name" in the header XML into "Abc". A
                        ' search entry without a trailing colon is skipped, and the search text is
                        ' used as a regex after "\$".
                        For i As Integer = 0 To arrMappings.Length - 1 Step 2
                            Dim oSearchString As String = arrMappings(i)
                            Dim oReplaceString As String = arrMappings(i + 1)

                            If oSearchString.EndsWith(":"c) Then
                                strNewHeaderXML = strNewHeaderXML.RegexReplace("\$" & oSearchString.Substring(0, oSearchString.Length - 1), oReplaceString)
                            End If
                        Next
                    End If

                    ' Empty XML or a default form counts as not found: the error is shown and the
                    ' object keeps the values it already had.
                    If Not String.IsNullOrEmpty(strNewHeaderXML) AndAlso Not mdCustomForm.IsDefaultForm(strNewHeaderXML) Then


                        ' The serializer is rooted at the runtime type of the object under
                        ' construction. Include or Import attributes inside the fetched form
                        ' re-enter this handler.
                        Dim oWizardConfiguration = GetSerializerFull(e.ObjectBeingDeserialized.GetType()).Deserialize(New StringReader(strNewHeaderXML))

                        ' Only public fields are copied from the fetched object, overwriting the
                        ' current values; members exposed only as properties, such as HintText,
                        ' are not carried over.
                        For Each itm As FieldInfo In e.ObjectBeingDeserialized.GetType().GetFields()
                            itm.SetValue(e.ObjectBeingDeserialized, itm.GetValue(oWizardConfiguration))
                        Next
                    Else
                        ShowError(_TF("Die eingebundene Oberfläche {0} konnte nicht gefunden werden", oHeaderFormName))
                    End If
                Catch ex As Exception
                    ShowError(ex, _TF("Fehler beim lesen der eingebundenen Oberfläche {0}", oHeaderFormName), True)
                End Try
            End If
        End Sub

        Public Shared Function Deserialize(strXML As String) As WizardConfiguration
            ' The string becomes Windows-1252 bytes, matching the encoding name GetXML writes into
            ' the declaration, so GetXML output reads back with the same character mapping.
            Dim oStream As New MemoryStream(Encoding.GetEncoding(1252).GetBytes(strXML))
            Dim oWizardConfiguration = CType(GetSerializerFull().Deserialize(oStream), WizardConfiguration)
            Return oWizardConfiguration
        End Function

        Public Function GetXML() As String
            Dim oStringWriter As New StringWriter
            GetSerializerFull().Serialize(oStringWriter, Me)
            ' StringWriter declares utf-16; swapping that name lets the text go back through
            ' Deserialize, whose stream carries 1252 bytes.
            Return Replace(oStringWriter.ToString(), "utf-16", "Windows-1252", StringComparison.InvariantCulture)
        End Function

#End Region

        Public Property Panes As List(Of PaneDefinition)
            Get
                Return _Panes
            End Get
            Set(value As List(Of PaneDefinition))
                _Panes = value
            End Set
        End Property

        ''' <summary>
        ''' Captures a Config child element as a raw XElement without typed parsing.
        ''' </summary>
        <XmlAnyElement("Config")>
        Public Property Config As XElement
            Get
                Return _Config
            End Get
            Set(value As XElement)
                _Config = value
            End Set
        End Property

    End Class

    Public Class PaneDefinition
        Public Version As String
        Public PathFlow As Integer
        Public Header As String
        Public TableID As String
        Public BreadcrumbName As String
        ''' <summary>
        ''' The serializer sets hint text through the HintText property, so the setter's processing
        ''' also runs on load.
        ''' </summary>
        Private strHintText As String
        Public ShowNextButton As Boolean = True
        ''' <summary>
        ''' Each new pane starts with its own empty page list rather than Nothing.
        ''' </summary>
        Public Pages As ucDataExplorer.clPageList = New ucDataExplorer.clPageList
        Public LockDataRecord As Boolean = False

        Public Property HintText As String
            Get
                Return strHintText
            End Get
            Set(value As String)
                ' Escapes are resolved first and the result goes through _T. The stored text is
                ' this processed value, and serializing writes it back out in processed form.
                strHintText = _T(ReplaceEscapes(value))
            End Set
        End Property

    End Class


#End Region

End Class

''' <summary>
''' Carries no message or extra data, so catchers can tell it apart only by its type.
''' </summary>
Public Class UserAbortedException
    Inherits Exception

#Region " Constructor "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
