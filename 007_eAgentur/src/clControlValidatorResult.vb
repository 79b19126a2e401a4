''' <summary>
''' Carries one validation outcome as a message plus a severity, which the validators fill in. A
''' fresh instance is NotChecked and has no message.
''' </summary>
Public Class clControlValidatorResult
    Public Enum enValidationResult
        enNotChecked = -1
        enOK = 0
        enInfo = 1
        enWarn = 2
        enError = 3
    End Enum
    Public Message As String = Nothing
    Public Result As clControlValidatorResult.enValidationResult = enValidationResult.enNotChecked
    Sub New()
    End Sub
    Sub New(Message As String)
        Me.Message = Message
        ' A message given alone is treated as information rather than as OK or a warning.
        Result = clControlValidatorResult.enValidationResult.enInfo
    End Sub
    Sub New(Result As clControlValidatorResult.enValidationResult)
        Message = Nothing
        Me.Result = Result
    End Sub
    Sub New(Message As String, Result As clControlValidatorResult.enValidationResult)
        Me.Message = Message
        Me.Result = Result
    End Sub

End Class
