''' <summary>
''' Validates code as JSON by parsing it with clJSON.ParseJSON and turning any failure into one
''' clScriptException entry with line number -1.
''' </summary>
Public Class clBasicJSONValidator : Inherits clCodeValidator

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
