' Validates Opendata XML in stages. Empty code passes. Other code must start with '<' and be
' well-formed, and the root's default namespace selects an XSD, which is loaded through
' clResourceFileXmlResolver. Schema errors are gathered and thrown together, each mapped back to a
' source line with FindLine. XMLType separately classifies a document by namespace and its
' top-level children.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports mimevel.common.Exceptions

Public Class clOpenDataXMLValidator : Inherits clCodeValidator

  Public Sub New()
  End Sub

  Public Overrides Sub ValidateCode(oDataBlock As clDataBlock, strCode As String)

    Dim strOriginalXML As String = strCode

    Dim oXMLDoc As New Xml.XmlDocument
    ' When IsEmpty reports the code empty, nothing is checked and the method returns without
    ' error.
    If IsEmpty(strOriginalXML) = False Then
      ' Rejects text whose first non-blank character is not '<' before any parsing, with the fixed
      ' message "Kein XML gesetzt.".
      If strOriginalXML.Trim.StartsWith("<"c) = False Then
        Throw New clScriptException({New clErrorInformation("Kein XML gesetzt.", -1, 0, 0, "1", "")}, "clOpenDataValidator.OpendataXML")
      End If
      Try
        oXMLDoc.LoadXml(strOriginalXML)
      Catch ex As Xml.XmlException
        Dim strLine As String = strOriginalXML
        Dim arrLines As String() = strOriginalXML.Split(vbCrLf)
        ' The guard keeps the index inside the split lines; when it fails, the whole XML is
        ' reported as the line text.
        If arrLines.Length > ex.LineNumber - 1 Then strLine = arrLines(ex.LineNumber - 1)
        Throw New clScriptException({New clErrorInformation(ex.Message, ex.LineNumber, ex.LinePosition, 0, "xml", strLine)}, "clBasicScriptValidator.XML")
      End Try

      'Extract Namespace from XML. Use found Namespace to determine the XSD. Then validate

      Dim oXDoc As XDocument = XDocument.Parse(strOriginalXML)

      ' The root must declare its default namespace as an xmlns attribute, because its value
      ' selects the schema.
      Dim strNamespace As String = oXDoc.Root.Attribute("xmlns").Value

      Dim strXSD_Path As String = "resource:Schema/opendata/"
      Dim strXSD_FileName As String = ""

      ' Example: ".../investments/v2" gives "resource:Schema/opendata/investments.002.xsd"; person
      ' v2 is accepted here, although XMLType does not list it.
      Select Case strNamespace
        Case "https://mimevel.com/opendata/schemas/investments/v1" : strXSD_FileName = "investments.001.xsd"
        Case "https://mimevel.com/opendata/schemas/investments/v2" : strXSD_FileName = "investments.002.xsd"
        Case "https://mimevel.com/opendata/schemas/affiliates/v1" : strXSD_FileName = "affiliates.001.xsd"
        Case "https://mimevel.com/opendata/schemas/affiliates/v2" : strXSD_FileName = "affiliates.002.xsd"
        Case "https://mimevel.com/opendata/schemas/compliances/v1" : strXSD_FileName = "compliances.001.xsd"
        Case "https://mimevel.com/opendata/schemas/person/v2" : strXSD_FileName = "person.002.xsd"
      End Select

      ' An unknown namespace raises a MimevelException that names the namespace, not a
      ' clScriptException.
      If IsEmpty(strXSD_FileName) = True Then
        Throw New MimevelException(_TF("Der XML Namesspace {0} kann keinem gültigen Opendata XSD zugeordnet werden.", strNamespace))
      End If

      Dim oXmlSchemaSet As New Xml.Schema.XmlSchemaSet
      oXmlSchemaSet.XmlResolver = New clResourceFileXmlResolver
      oXmlSchemaSet.Add(strNamespace, strXSD_Path & strXSD_FileName)

      Dim arrMyErrors As New List(Of clErrorInformation)
      ' The handler collects schema problems instead of stopping at the first, so the user sees
      ' them all at once.
      oXDoc.Validate(oXmlSchemaSet,
        Sub(o As Object, e As Xml.Schema.ValidationEventArgs)
          Dim strMessage As String = e.Message & "(" & e.Exception.ToString & ")"
          If TypeOf o Is XElement Then
            Dim oElement As XElement = CType(o, XElement)
            ' The nearest ancestor that has a key attribute is used because its start tag can be
            ' found in the source text.
            Dim oParentKeyElement As XElement = GetParentElementWithKey(oElement)
            If oParentKeyElement IsNot Nothing Then
              Dim strParentKey As String = oParentKeyElement.ToString
              ' Cuts the serialized element just before its modified attribute, keeping a
              ' start-tag prefix such as <contract key="42" as the search fragment; this relies on
              ' the keyed element carrying modified="".
              strParentKey = strParentKey.Substring(0, strParentKey.IndexOf("modified="""))
              ' FindLine is zero-based, so +1 gives a 1-based line; no match gives -1 + 1 = 0.
              arrMyErrors.Add(New clErrorInformation(strMessage, FindLine(strOriginalXML, "*" & strParentKey & "*") + 1, 0, 0, "0", strParentKey))
            Else
              ' With no keyed ancestor, the first 20 characters of the element's serialized text
              ' serve as both search fragment and line text.
              arrMyErrors.Add(New clErrorInformation(strMessage, FindLine(strOriginalXML, "*" & oElement.ToString.Substring(0, 20) & "*") + 1, 0, 0, "0", oElement.ToString.Substring(0, 20)))
            End If
          Else
            ' A sender that is not an element gets no line position and category "1".
            arrMyErrors.Add(New clErrorInformation(strMessage, -1, 0, 0, "1", ""))
          End If
        End Sub)
      If arrMyErrors.Count > 0 Then
        Throw New clScriptException(arrMyErrors.ToArray, "clOpenDataValidator.OpendataXML")
      End If

    End If

  End Sub

  ''' <summary>
  ''' Maps the root namespace to a document kind. In the investments namespaces a customer child
  ''' wins over a contract child, and a document with neither, like any unlisted namespace, falls
  ''' through to enUndefined.
  ''' </summary>
  Public Function XMLType(strXML As String) As clInvestmentData.enOpendataDocument

    Dim oXDoc As XDocument = XDocument.Parse(strXML)

    Dim strNamespace As String = oXDoc.Root.Attribute("xmlns").Value

    Select Case strNamespace
      Case "https://mimevel.com/opendata/schemas/investments/v1"
        ' Elements looks only at direct children of the root in the same namespace.
        If oXDoc.Root.Elements(XName.[Get]("customer", "https://mimevel.com/opendata/schemas/investments/v1")).Any = True Then Return clInvestmentData.enOpendataDocument.enCustomerV1
        If oXDoc.Root.Elements(XName.[Get]("contract", "https://mimevel.com/opendata/schemas/investments/v1")).Any = True Then Return clInvestmentData.enOpendataDocument.enContractV1
      Case "https://mimevel.com/opendata/schemas/investments/v2"
        If oXDoc.Root.Elements(XName.[Get]("customer", "https://mimevel.com/opendata/schemas/investments/v2")).Any = True Then Return clInvestmentData.enOpendataDocument.enCustomerV2
        If oXDoc.Root.Elements(XName.[Get]("contract", "https://mimevel.com/opendata/schemas/investments/v2")).Any = True Then Return clInvestmentData.enOpendataDocument.enContractV2
      Case "https://mimevel.com/opendata/schemas/affiliates/v1"
        Return clInvestmentData.enOpendataDocument.enAffiliateV1
      Case "https://mimevel.com/opendata/schemas/affiliates/v2"
        Return clInvestmentData.enOpendataDocument.enAffiliateV2
      Case "https://mimevel.com/opendata/schemas/compliances/v1"
        Return clInvestmentData.enOpendataDocument.enComplianceV1
    End Select

    Return clInvestmentData.enOpendataDocument.enUndefined
  End Function

  ''' <summary>
  ''' Starts from the parent, not the element itself, and climbs until an element has a key
  ''' attribute; it returns Nothing once it passes the root.
  ''' </summary>
  Private Function GetParentElementWithKey(oElement As XElement) As XElement
    Dim oResult As XElement = oElement.Parent
    While oResult IsNot Nothing AndAlso oResult.Attribute("key") Is Nothing
      oResult = oResult.Parent
    End While
    Return oResult
  End Function
End Class
