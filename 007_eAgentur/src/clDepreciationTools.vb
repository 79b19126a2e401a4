''' <summary>
''' Checks a percentage text field. It warns when the field is empty or when its integer value falls
''' outside 1 to 100, and otherwise returns OK with an empty message.
''' </summary>
Public Class clDepreciationTools

  Public Shared Sub ValidatePercentage(oDataBlock As clDataBlock, oResult As clControlValidatorResult, strPercentage As String)
    Dim nPercentage As Integer

    oResult.Result = clControlValidatorResult.enValidationResult.enOK
    If IsEmpty(strPercentage) Then
      oResult.Result = clControlValidatorResult.enValidationResult.enWarn
      oResult.Message = _T("Der Prozentsatz darf nicht leer sein.", Nothing)
    Else
      nPercentage = MakeInt(strPercentage)
      ' Zero is rejected, even though the message says between 0 and 100.
      If nPercentage > 0 AndAlso nPercentage <= 100 Then
        oResult.Result = clControlValidatorResult.enValidationResult.enOK
        oResult.Message = ""
      Else
        oResult.Result = clControlValidatorResult.enValidationResult.enWarn
        oResult.Message = _T("Der Prozentsatz muss zwischen 0 und 100 sein.", Nothing)
      End If
    End If
  End Sub
End Class
