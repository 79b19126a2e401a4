''' <summary>
''' Checks that code is well-formed XML by loading it into an XmlDocument; an XmlException becomes a
''' clScriptException that carries the line, the position and that line's text.
''' </summary>
Public Class clBasicXMLValidator : Inherits clCodeValidator

  Public Sub New()
  End Sub

  Public Overrides Sub ValidateCode(oDataBlock As clDataBlock, strCode As String)
    Try
      Dim oXMLDoc As New Xml.XmlDocument
      oXMLDoc.LoadXml(strCode)
    Catch ex As Xml.XmlException
      Throw New clScriptException({New clErrorInformation(ex.Message, ex.LineNumber, ex.LinePosition, 0, "xml", strCode.Split(vbCrLf)(ex.LineNumber - 1))}, "clBasicScriptValidator.XML")
    End Try
  End Sub

End Class
