' Performs the same check as its base: the code is parsed with clJSON.ParseJSON, and any exception
' becomes one clScriptException entry without a line number.
Imports System.Xml.Serialization
Imports System.Xml.Schema

Public Class clOpendataJsonValidator : Inherits clBasicJSONValidator

  Public Sub New()
  End Sub

  Public Overrides Sub ValidateCode(oDataBlock As clDataBlock, strCode As String)
    Try
      clJSON.ParseJSON(strCode)
    Catch ex As Exception
      Throw New clScriptException({New clErrorInformation(ex.Message, -1, 0, 0, "1", "")}, "clOpendataJsonValidator.OpendataXML")
    End Try
  End Sub
End Class
