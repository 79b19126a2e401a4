' Validates an XForm in two phases. Well-formedness is checked first, and the first parse error
' stops the check. DTD validation follows: a DOCTYPE for xform.dtd is prepended and the text is
' re-read by a validating XmlReader whose resolver loads the DTD from resources. Every DTD problem
' is gathered and thrown as one clScriptException.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema

Public Class clXFormValidator : Inherits clCodeValidator

  ''' <summary>
  ''' Created lazily on the first validation and then shared by all instances.
  ''' </summary>
  Private Shared moXFormsDTDXmlResolver As clResourceFileXmlResolver

  Public Sub New()
  End Sub

  Private Class clXFormsDTDResolver : Inherits clResourceFileXmlResolver

    Public Sub New()
    End Sub

    Public Overrides Function GetEntity(absoluteUri As Uri, role As String, ofObjectToReturn As Type) As Object
      ' Resource URIs whose path contains a W3C public identifier yield Nothing instead of going
      ' to the base resolver.
      If absoluteUri.Scheme = "resource" AndAlso absoluteUri.AbsolutePath.Contains("/-//W3C//") Then
        Return Nothing
      Else
        Return MyBase.GetEntity(absoluteUri, role, ofObjectToReturn)
      End If
    End Function

  End Class

  Public Overrides Sub ValidateCode(oDataBlock As clDataBlock, strCode As String)
    Dim strOriginalXML As String = strCode
    Try
      Dim oXMLDoc As New Xml.XmlDocument
      oXMLDoc.LoadXml(strOriginalXML)
    Catch ex As Xml.XmlException
      Throw New clScriptException({New clErrorInformation(ex.Message, ex.LineNumber, ex.LinePosition, 0, "xmlform", strOriginalXML.GetLine(ex.LineNumber, False))}, "clBasicScriptValidator.XML")
    End Try

    ' Validate DTD
    Dim arrAllErrors As New List(Of clErrorInformation)
    Try
      If moXFormsDTDXmlResolver Is Nothing Then moXFormsDTDXmlResolver = New clXFormsDTDResolver

      Dim oReaderSettings As New XmlReaderSettings
      oReaderSettings.DtdProcessing = DtdProcessing.Parse
      oReaderSettings.ValidationType = ValidationType.DTD

      'Set the DTD path. resource:dtd.zip represents entity path for the DTD file
      Dim strBasePath As String = "resource://eAgentur.xforms-dtd.zip/"
      oReaderSettings.XmlResolver = moXFormsDTDXmlResolver

      AddHandler oReaderSettings.ValidationEventHandler,
        Sub(sender As Object, e As System.Xml.Schema.ValidationEventArgs)
          ' Schema exceptions carry a line and position, so the matching source line is attached;
          ' anything else becomes an entry without a location.
          If TypeOf e.Exception Is System.Xml.Schema.XmlSchemaException Then
            With CType(e.Exception, System.Xml.Schema.XmlSchemaException)
              arrAllErrors.Add(New clErrorInformation(.Message, .LineNumber, .LinePosition, 0, "xform", strOriginalXML.Split(vbCrLf)(.LineNumber - 1)))
            End With
          Else
            arrAllErrors.Add(New clErrorInformation(e.Exception.Message, -1, 0, 0, "1", ""))
          End If
        End Sub

      Dim oXDoc As XDocument = XDocument.Parse(strOriginalXML, LoadOptions.PreserveWhitespace Or LoadOptions.SetLineInfo)

      ' The DOCTYPE names xform as the root element, and the DTD validation checks the root
      ' against it.
      oXDoc.AddFirst(New XDocumentType("xform", Nothing, "xform.dtd", Nothing))
      Dim reader As Xml.XmlReader = Xml.XmlReader.Create(New IO.StringReader(oXDoc.ToString), oReaderSettings, strBasePath)

      ' Reading to the end drives the validation, and the handler fires during Read.
      While reader.Read()
      End While

    Catch ex As Exception
      ' Any exception in this phase becomes one more entry instead of escaping, so it is reported
      ' with the DTD errors.
      arrAllErrors.Add(New clErrorInformation(ex.Message, -1, 0, 0, "1", ""))
    End Try

    If arrAllErrors.Count > 0 Then
      Throw New clScriptException(arrAllErrors.ToArray, "clXFormValidator.OpendataXML")
    End If
  End Sub

End Class
