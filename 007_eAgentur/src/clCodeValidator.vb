''' <summary>
''' Abstract base for validators: each subclass implements ValidateCode and reports problems by
''' throwing, while FindLine gives the zero-based index of the first matching line, or -1. A
''' trailing asterisk makes FindLine match loosely: "abc" needs an exactly equal line, "abc*" a line
''' whose trimmed text starts with abc, and "*abc*" a line that contains abc.
''' </summary>
Public MustInherit Class clCodeValidator
  Implements ICodeValidator

  Protected Sub New()
  End Sub

  Public MustOverride Sub ValidateCode(oDataBlock As clDataBlock, strCode As String) Implements ICodeValidator.ValidateCode

  Protected Function FindLine(strCode As String, strString As String) As Integer
    Dim blnEquals As Boolean = True
    Dim blnContains As Boolean = False
    If strString.EndsWith("*"c) = True Then
      strString = strString.TrimEnd("*"c)
      blnEquals = False
      If strString.StartsWith("*"c) = True Then
        strString = strString.TrimStart("*"c)
        blnContains = True
      End If
    End If
    Dim arrLines As String() = strCode.Split(vbCrLf)
    For i As Integer = 0 To arrLines.Length - 1
      If blnEquals = True Then
        If arrLines(i).Equals(strString) = True Then Return i
      ElseIf blnContains = True Then
        If arrLines(i).Contains(strString) = True Then Return i
      Else
        If arrLines(i).Trim.StartsWith(strString) = True Then Return i
      End If
    Next
    Return -1
  End Function

End Class
