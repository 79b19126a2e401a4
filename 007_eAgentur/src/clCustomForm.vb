' Keeps an input-form definition as one XML document that holds the layout elements plus zero or
' more code elements, each a CDATA block keyed by a language that comes from its type attribute or
' is inferred from the code. Setting Xml parses the text and marks it valid only when it looks
' like an XML declaration or an xform element; the other members read or rewrite that parsed
' document, and Xml returns the raw text otherwise. For VB.NET code, a designer region is
' regenerated from the current layout whenever code is read without one or the layout is replaced.
' That region declares one WithEvents field per named item, tabcontrol or frame and assigns each
' field in Form_InitializeComponents. SetCodeTags rewrites all code elements at once and raises
' Changed.
Option Explicit On
Option Strict On

Imports System
Imports System.Xml
Imports mimevel.common.Exceptions
Imports System.Xml.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Linq
''' <summary>
''' Representiert ein Eingabeformular.
''' </summary>
''' <remarks></remarks>
Public Class clCustomForm

  Public Const TAG_VERSION As String = "version"
  Public Const TAG_CODE As String = "code"

  ''' <summary>
  ''' Only the first five members have explicit values; the Live members continue the numbering from
  ''' XForms, so LiveForm is 6 and LiveStyles is 12.
  ''' </summary>
  Public Enum enCFType
    '   Default Custom Forms
    '   --------------------
    Main = 1
    Form = 2
    Config = 3
    Web = 4
    XForms = 5

    '   Live-Forms Live App & Components
    '   --------------------------------
    LiveForm
    LiveApp
    LiveComponent
    LiveFunctionLibrary

    LiveConfig
    LiveWidget
    LiveStyles
  End Enum

  ''' <summary>
  ''' moXml is meaningful only while mbValid is True; mstrOriginalXml keeps the last assigned text
  ''' so that input which was not parsed is handed back unchanged by Xml.
  ''' </summary>
  Dim moXml As XmlDocument = New XmlDocument
  Dim mstrOriginalXml As String
  Dim mbValid As Boolean = False
  Public Event Changed()
  Dim moRowIdentifier As clRowIdentifier = Nothing

  Public Property Xml() As String
    Get
      If mbValid Then
        ' A valid document is re-serialized, so reading Xml returns reformatted text plus a
        ' trailing line break rather than the exact string that was assigned.
        Return mdTools.BeautifyXML(moXml.OuterXml) & vbNewLine
      End If

      Return mstrOriginalXml
    End Get
    Set(ByVal value As String)
      ' Validity is reset first; if the text is not parsed, mbValid stays False while moXml still
      ' holds the previous document.
      mbValid = False
      mstrOriginalXml = value

      ' Null or empty text becomes "<xml/>", which matches neither accepted start, so an empty
      ' form is stored but is never valid.
      If String.IsNullOrEmpty(value) Then value = "<xml/>"

      Try
        ' The "<?xml" test is case-sensitive, while the "<xform version" test ignores case and
        ' also requires a closing ">" at the end.
        If value.StartsWith("<?xml") OrElse (value.StartsWithCI("<xform version") AndAlso value.EndsWith(">"c)) Then
          moXml.LoadXml(value)
          mbValid = True
        End If
      Catch ex As Exception
        ' A parse error is reported, and the object stays invalid.
        mdTools.ShowError(ex, Nothing, True)
      End Try
    End Set
  End Property


  ''' <summary>
  ''' UpdateDesignerVbCodeBlock finds an existing region only by these exact strings, including the
  ''' CRLF line ends and the blank line after the start line.
  ''' </summary>
  Const cstrDesignerCodeMarker As String = "Designer Generated Code - Do not modify!"
  Const cstrDesignerCodeMarkerStart As String = "#Region """ & cstrDesignerCodeMarker & """" & vbCrLf & vbCrLf
  Const cstrDesignerCodeMarkerEnd As String = "#End Region 'Designer Generated Code - Do not modify!" & vbCrLf


  ''' <summary>
  ''' Meldewesen: Die Eigenschaft "CustomFormXml", die aus alter Sicht den CustomForm-Text enthält,
  ''' die die Komponenten repräsentiert (Xml-Text), enthält ab jetzt einen XML-Text, der die Komponenten
  ''' repräsentiert plus die VB-CodeBehind-Codes. Für die Weiterverarbeitung hier und im
  ''' Designer/Gruppenfeldeditor geht also der VB-CodeBehind-Code alt verloren.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property LayoutXml() As String
    Get
      If Not mbValid Then Return ""

      ' The method works on a copy so that stripping the code elements leaves moXml untouched.
      Dim xml As New XmlDocument

      Try
        xml.LoadXml(moXml.OuterXml)
      Catch ex As Exception
        xml.LoadXml("<xml/>")
      End Try

      Dim lstCodes As XmlNodeList = xml.GetElementsByTagName(TAG_CODE)
      If lstCodes.Count > 0 Then
        ' The loop runs backwards because GetElementsByTagName returns a live list that shrinks as
        ' nodes are removed.
        For i As Integer = lstCodes.Count - 1 To 0 Step -1
          xml.DocumentElement.RemoveChild(lstCodes(i))
        Next
      End If

      Return mdTools.BeautifyXML(xml.OuterXml)
    End Get
    Set(ByVal value As String)
      ' Builds a fresh form from the new layout, then reattaches the current code with each VB.NET
      ' designer region regenerated against that layout. SetCodeTags also drops the version
      ' element, so after a layout edit IsDefault is False.
      Dim oCF As New clCustomForm()
      oCF.Xml = value
      oCF.RowIdentifier = RowIdentifier

      Dim dicVBNetCodeNew As New Dictionary(Of String, String)
      For Each colCode As KeyValuePair(Of String, String) In GetCodeTags()
        ' UpdateDesignerVbCodeBlock returns code without the "'VB.NET" marker unchanged, so only
        ' VB.NET code is rewritten here.
        dicVBNetCodeNew(colCode.Key) = UpdateDesignerVbCodeBlock(value, colCode.Value)
      Next
      oCF.SetCodeTags(dicVBNetCodeNew)
      Xml = oCF.Xml

      RaiseEvent Changed()
    End Set
  End Property


  ''' <summary>
  ''' Builds a language-to-code map from the code elements, or an empty map for an invalid form.
  ''' Without a type attribute the language comes from clCodeItems.GetLanguageByCode on the code
  ''' text. Elements whose language comes out empty are skipped, and a later element with the same
  ''' language overwrites an earlier one.
  ''' </summary>
  Public Function GetCodeTags() As Dictionary(Of String, String)
    Dim dicCodes As New Dictionary(Of String, String)
    Dim lstCodes As XmlNodeList = moXml.GetElementsByTagName(TAG_CODE)

    If mbValid AndAlso lstCodes.Count > 0 Then
      For Each oNode As XmlNode In lstCodes
        Dim strCode As String = oNode.InnerText
        Dim strLanguage As String = If(oNode.Attributes("type") IsNot Nothing, _
                                       oNode.Attributes("type").Value, _
                                       clCodeItems.GetLanguageByCode(strCode, "VB.NET"))
        If Not mdTools.IsEmpty(strLanguage) Then
          ' Code holding the encoded marker "&apos;VB.NET" goes through mdDeEncode.Decode before
          ' the marker checks below.
          If strCode.ContainsCI("&apos;VB.NET") Then
            strCode = mdDeEncode.Decode(strCode)
          End If
          ' Reverses the "]]>" escaping that SetCodeTags applies.
          If strCode.Contains("&rsqb;]>") Then
            strCode = strCode.Replace("&rsqb;]>", "]]>")
          End If
          ' VB.NET code that lacks a designer region gets one generated from the current layout.
          ' Code that already has a region is returned as stored, so that region may not match the
          ' layout until LayoutXml is set.
          If strCode.ContainsCI("'VB.NET") AndAlso Not strCode.Contains(cstrDesignerCodeMarkerStart) Then
            strCode = UpdateDesignerVbCodeBlock(LayoutXml, strCode)
          End If
          dicCodes(strLanguage) = mdToolsPrivate.Trim(strCode)
        End If
      Next
    End If

    Return dicCodes
  End Function


  Public Function GetCode(codeType As String) As String
    Dim codeTags As Dictionary(Of String, String) = GetCodeTags()
    If codeType Is Nothing Then
      ' With no codeType, the first map entry is returned; on an empty map FirstOrDefault yields a
      ' default pair, so the result is Nothing. A language that is not present gives "".
      Return codeTags.FirstOrDefault().Value
    ElseIf codeTags.ContainsKey(codeType) Then
      Return GetCodeTags()(codeType)
    End If
    Return ""
  End Function


  ''' <summary>
  ''' Replaces every code element with the given map, written in key order. Entries whose trimmed
  ''' code is empty are dropped, so mapping a language to "" deletes its code.
  ''' </summary>
  Public Sub SetCodeTags(codeTags As Dictionary(Of String, String))
    '   Delete old code
    Dim oldCodeTagNodes As XmlNodeList = moXml.GetElementsByTagName(TAG_CODE)
    For i As Integer = oldCodeTagNodes.Count - 1 To 0 Step -1
      moXml.DocumentElement.RemoveChild(oldCodeTagNodes(i))
    Next

    '   Delete version node; Dieser Code ist nicht mehr aus dem Default Form-Code aktualisierbar.
    If (moXml.GetElementsByTagName(TAG_VERSION).Count > 0) Then
      ' Once this element is removed, IsDefault is False and Version is 0.
      moXml.DocumentElement.RemoveChild(moXml.GetElementsByTagName(TAG_VERSION).Item(0))
    End If

    '   Write code
    For Each c As KeyValuePair(Of String, String) In From cd In codeTags Order By cd.Key
      Dim code As String = mdToolsPrivate.Trim(c.Value)
      If code = "" Then Continue For

      Dim oElement As XmlNode = moXml.CreateNode(XmlNodeType.Element, Nothing, TAG_CODE, Nothing)
      Dim oText As XmlNode = moXml.CreateNode(XmlNodeType.CDATA, Nothing, TAG_CODE, Nothing)
      ' A literal "]]>" would end the CDATA section early, so it is stored as "&rsqb;]>" and
      ' turned back when read.
      If code.Contains("]]>") Then code = code.Replace("]]>", "&rsqb;]>")
      ' The blank lines around the code keep it apart from the CDATA delimiters in the stored
      ' text.
      oText.InnerText = vbNewLine & vbNewLine & code & vbNewLine & vbNewLine
      ' The type attribute is written whenever there are several entries, and for Java or C# even
      ' when alone. A lone block of another language is stored untyped, and GetCodeTags infers its
      ' language from the code again.
      If codeTags.Count > 1 OrElse c.Key.IsAnyOf("Java", "C#") Then
        Dim oAttribute As XmlAttribute = moXml.CreateAttribute("type")
        oAttribute.Value = c.Key
        oElement.Attributes.Append(oAttribute)
      End If
      oElement.AppendChild(oText)
      If moXml.DocumentElement IsNot Nothing Then
        moXml.DocumentElement.AppendChild(oElement)
      Else
        ' Without a root element nothing can be attached, so the method leaves without raising
        ' Changed.
        Return
      End If
    Next

    RaiseEvent Changed()
  End Sub


  ''' <summary>
  ''' Replaces one language's code and keeps the others. With no codeType, the language is derived
  ''' from the code with an empty fallback, and if none is found nothing changes. Empty code removes
  ''' that language through SetCodeTags.
  ''' </summary>
  Public Sub SetCode(codeType As String, code As String)
    Dim codeTags As Dictionary(Of String, String) = GetCodeTags()
    If codeType Is Nothing Then codeType = clCodeItems.GetLanguageByCode(code, "")
    If Not mdTools.IsEmpty(codeType) Then
      codeTags(codeType) = code
      SetCodeTags(codeTags)
    End If
  End Sub


  Public Shared Function GetAllowedCodeTypes(formType As enCFType) As List(Of String)
    Dim allowedCodeTypes As New List(Of String)
    ' Web and XForms forms allow Java and C#; every other type allows only VB.NET.
    If formType.IsAnyOf(enCFType.Web, enCFType.XForms) Then
      allowedCodeTypes.Add("Java")
      allowedCodeTypes.Add("C#")
    Else
      allowedCodeTypes.Add("VB.NET")
    End If
    Return allowedCodeTypes
  End Function


  Public ReadOnly Property IsDefault() As Boolean
    Get
      ' A version element anywhere in the document makes the form count as default.
      Return (moXml.GetElementsByTagName(TAG_VERSION).Count > 0)
    End Get
  End Property


  Public ReadOnly Property Version() As Integer
    Get
      Dim strVersion As Integer = 0
      If moXml.GetElementsByTagName(TAG_VERSION).Count > 0 Then
        ' Only the first version element is read; when there is none, the result is 0.
        strVersion = mdTypes.MakeInt(moXml.GetElementsByTagName(TAG_VERSION).Item(0).InnerText)
      End If
      Return strVersion
    End Get
  End Property


  ''' <summary>
  ''' Rowidentifier for changeevents
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Property RowIdentifier() As clRowIdentifier
    Get
      Return moRowIdentifier
    End Get
    Set(ByVal value As clRowIdentifier)
      moRowIdentifier = value
    End Set
  End Property


  ''' <summary>
  ''' Each matching character becomes "_" in generated variable names; for example, "btn.Save-1"
  ''' becomes "btn_Save_1".
  ''' </summary>
  Private Shared gmRegExInvalidVbNetVarNameChars As New Regex("[ \-\.&/\~`\[\]{}\(\)\*=^%#\<\>]")


  ''' <summary>
  ''' Returns Nothing unless the code contains "Class " in any case. Otherwise it emits declarations
  ''' for named items that have a Type attribute, then for tabcontrols, then for frames, all
  ''' followed by Form_InitializeComponents holding the matching assignments. The "\t" placeholders
  ''' become real tabs only at the end.
  ''' </summary>
  Friend Shared Function GenerateDesignerVbCodeBlock(strXml As String, strCode As String) As String
    If strCode.ContainsCI("Class ") Then
      Dim strCodeDecl As New StringBuilder
      Dim strCodeInit As New StringBuilder

      ' XDocument.Parse throws on text that is not XML, such as the "" that LayoutXml returns for
      ' an invalid form; UpdateDesignerVbCodeBlock catches this and logs it.
      Dim xml As XDocument = XDocument.Parse(strXml)

      For Each xCtrl As XElement In From x As XElement In xml.Document.Descendants(XName.Get("item", "")) Where mdTools.IsNotEmpty(x.@name) OrElse mdTools.IsNotEmpty(x.@Name)
        If mdTools.IsNotEmpty(xCtrl.@<Type>) Then AddVbCodeBlockForControl(xCtrl, xCtrl.@<Type>, strCodeDecl, strCodeInit)
      Next

      For Each xCtrl As XElement In From x As XElement In xml.Document.Descendants(XName.Get("tabcontrol", "")) Where mdTools.IsNotEmpty(x.@name) OrElse mdTools.IsNotEmpty(x.@Name)
        AddVbCodeBlockForControl(xCtrl, "tabcontrol", strCodeDecl, strCodeInit)
      Next

      For Each xCtrl As XElement In From x As XElement In xml.Document.Descendants(XName.Get("frame", "")) Where mdTools.IsNotEmpty(x.@name) OrElse mdTools.IsNotEmpty(x.@Name)
        AddVbCodeBlockForControl(xCtrl, "frame", strCodeDecl, strCodeInit)
      Next

      Return (strCodeDecl.ToString + vbNewLine + "\tSub Form_InitializeComponents()" + vbNewLine + strCodeInit.ToString + vbNewLine + "\tEnd Sub" + vbNewLine + "").Replace("\t", vbTab)
    Else
      Return Nothing
    End If
  End Function


  ''' <summary>
  ''' Appends one field declaration and one assignment for a control, reading the lowercase name
  ''' attribute before Name. A name such as "my field" becomes the variable my_field, while
  ''' GetControl still receives "my field". A name found in glstVBNetKeywords is wrapped in
  ''' brackets.
  ''' </summary>
  Private Shared Sub AddVbCodeBlockForControl(oCtrl As XElement, strCFType As String,
                                              strDesignerCodeBehindCodeDecl As StringBuilder, strDesignerCodeBehindCode As StringBuilder)
    Dim strClassName As String = ucCustomForm.GetClassNameFromItemType(strCFType)
    ' Control types that ucCustomForm maps to no class get no field.
    If String.IsNullOrEmpty(strClassName) Then Return

    Dim strCtrlName As String = If(oCtrl.@name, oCtrl.@Name)
    Dim strVariableName As String = gmRegExInvalidVbNetVarNameChars.Replace(strCtrlName, "_")
    If ucCodeMax.glstVBNetKeywords.Contains(strVariableName, StringComparer.InvariantCultureIgnoreCase) Then
      strVariableName = "[" & strVariableName & "]"
    End If

    strDesignerCodeBehindCodeDecl.Append("\tPublic WithEvents ").Append(strVariableName).Append(" As ").AppendLine(strClassName)
    strDesignerCodeBehindCode.Append("\t\t").Append(strVariableName).Append(" = DirectCast(Me.GetControl(""").Append(strCtrlName).Append("""), ").Append(strClassName).AppendLine(")")
  End Sub


  ''' <summary>
  ''' Only code containing "'VB.NET" is changed. An existing region is cut out together with the
  ''' indentation before its start marker, and the new block is inserted at that spot; without a
  ''' region, the block goes in front of the last "End Class". On an exception the error is logged
  ''' and the code is returned as it stands.
  ''' </summary>
  Friend Shared Function UpdateDesignerVbCodeBlock(strXml As String, strCode As String) As String
    If String.IsNullOrEmpty(strCode) OrElse Not strCode.ContainsCI("'VB.NET") Then Return strCode

    Try
      Dim strDesignerCodeBheindCode As String = GenerateDesignerVbCodeBlock(strXml, strCode)

      Dim nIdx As Integer = strCode.IndexOf(cstrDesignerCodeMarkerStart)
      Dim nIdxEnd As Integer = strCode.IndexOf(cstrDesignerCodeMarkerEnd, nIdx + 1)
      If (nIdx > -1 AndAlso (nIdxEnd > -1)) Then
        ' The loop walks back over tabs and spaces so that the removal also takes the indentation
        ' of the start line.
        While (nIdx > 1 AndAlso (strCode.Chars(nIdx - 1).IsAnyOf(vbTab.Chars(0), " "c)))
          nIdx -= 1
        End While
        strCode = strCode.Remove(nIdx, nIdxEnd - nIdx + cstrDesignerCodeMarkerEnd.Length)
      Else
        nIdx = strCode.LastIndexOf("End Class")
      End If

      ' When generation yields nothing (no "Class " in the code), nothing is inserted, so an
      ' existing region is simply removed.
      If (nIdx > -1 AndAlso (Not String.IsNullOrEmpty(mdToolsPrivate.Trim(strDesignerCodeBheindCode)))) Then
        ' Five characters before the insertion point containing at most one LF get an extra line
        ' break first; advancing by 2 steps over that CRLF.
        If (nIdx > 5 AndAlso strCode.Substring(nIdx - 5, 5).Split(vbLf.Chars(0)).Length <= 2) Then
          strCode = strCode.Insert(nIdx, vbNewLine)
          nIdx += 2
        End If

        strCode = strCode.Insert(nIdx, cstrDesignerCodeMarkerStart + strDesignerCodeBheindCode + cstrDesignerCodeMarkerEnd)
      End If
      Return strCode
    Catch ex As Exception
      mdLogger.LogException(NameOf(UpdateDesignerVbCodeBlock), ex)
    End Try
    Return strCode
  End Function

  ''' <summary>
  ''' Holds a form's base name. Factory creates a ucCustomForm for a data block and loads the XML
  ''' that mdCustomForm.GetCustomForm returns for that name; RealName and XML play no part in it.
  ''' </summary>
  Public Class clCustomFormInfo

    Public Sub New(ByVal strBaseName As String)
      mstrBaseName = strBaseName
    End Sub

    Private mstrBaseName As String
    Public ReadOnly Property BaseName() As String
      Get
        Return mstrBaseName
      End Get
    End Property


    Public Property RealName As String
    Public Property XML As String

    Public Function Factory(ByVal DataBlock As clDataBlock) As ucCustomForm
      Dim CFI As New ucCustomForm(DataBlock, BaseName)
      CFI.LoadXML(mdCustomForm.GetCustomForm(DataBlock, BaseName))
      Return CFI
    End Function

  End Class

  ''' <summary>
  ''' The order of the tests matters, and they are case-sensitive. For example, "Config_Main_A"
  ''' gives Main because it is tested before the general prefix, "Config_B" gives Config, and a name
  ''' matching nothing gives Form.
  ''' </summary>
  Public Shared Function CustomFormTypeFromName(ByVal strName As String) As enCFType
    If strName.StartsWith("Config_Main") Then
      Return enCFType.Main
    ElseIf strName.StartsWith("Config_") Then
      Return enCFType.Config
    ElseIf strName.StartsWith("Web_") Then
      Return enCFType.Web
    ElseIf strName.StartsWith("XForm_") Then
      Return enCFType.XForms
    ElseIf strName.StartsWith("Main_") OrElse strName.EndsWith("_Main") Then
      Return enCFType.Main
    Else
      Return enCFType.Form
    End If
  End Function


  Public Shared Function TabIndexForCustomFormType(nType As Integer) As Integer

    ' Form maps to 0, Main to 1, Config to 2, and Web and XForms share 3. Any other value,
    ' including the Live types, falls back to 0.
    Select Case nType
      Case enCFType.Form : Return 0
      Case enCFType.Main : Return 1
      Case enCFType.Config : Return 2
      Case enCFType.Web, enCFType.XForms : Return 3
      Case Else : Return 0
    End Select

  End Function

End Class
