''' <summary>
''' Skript zur Überprüfung von z.B. eindeutige Kontraktnummer
''' </summary>
Public Class clContractTools

  ''' <summary>
  ''' The checks run in order and the first failure returns. An empty ID is a warning. A space, a
  ''' pattern message from clCounter or an existing ID is an error. Only when all checks pass is the
  ''' result OK with an empty message.
  ''' </summary>
  Public Shared Sub ValidateContractID(oDataBlock As clDataBlock, strContractID As String, ByRef result As clControlValidatorResult)
    Dim mess As String

    If IsEmpty(strContractID) Then
      result.Message = _T("Bitte geben Sie eine Vertragsnummer ein.", Nothing)
      result.Result = clControlValidatorResult.enValidationResult.enWarn
      Return
    End If

    ' Only the space character is tested here. Other rules on the format come from the pattern
    ' check below.
    If strContractID.Contains(" ") Then
      result.Message = _T("Bitte geben Sie keine Leerzeichen ein", Nothing)
      result.Result = clControlValidatorResult.enValidationResult.enError
      Return
    End If

    mess = clCounter.ValidateContractPattern(strContractID)
    If IsNotEmpty(mess) Then
      result.Result = clControlValidatorResult.enValidationResult.enError
      result.Message = mess
      Return
    End If

    If CheckContractIDExists(oDataBlock, strContractID) Then
      result.Message = _T("Die Vertragsnummer ist bereits vorhanden.", Nothing)
      result.Result = clControlValidatorResult.enValidationResult.enError
      Return
    End If
    result.Message = ""
    result.Result = clControlValidatorResult.enValidationResult.enOK
  End Sub

  Public Shared Function CheckContractIDExists(oDataBlock As clDataBlock, strContractID As String) As Boolean
    Dim qy As New clSQLQueryNew(xtbl.VT.Table, enSqlFlags.None)
    qy.Fields.Add("20000")
    qy.Where.AddSimplePart("20000", strContractID)
    ' Queries field 20000 of the VT table for this exact ID. Any returned row means the ID is
    ' taken.
    Return oDataBlock.GetDataEngine().GetListNew(qy, -1, 0).Rows.Count <> 0
  End Function
End Class
